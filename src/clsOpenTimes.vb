' Loads, edits, validates and saves opening-time rows in the OpenTimes table, each row holding a
' start day and time and an end day and time for one Type and SenderReceiverID.
' GetOpenTimesDataSet and GetSQL_OpenTimes read rows into a DataSet, with day codes joined from
' Param. SetGrid binds that DataSet to a grid. Populate_OpenTimes turns one row into a
' cls_OpenTimes. UpdateOpenTimesDataset writes the grid's rows back by deleting and re-inserting
' them through InsertOpenTimes. SetTableStyle must run first, because colValueChanged and
' ValidateGrid read the grid and column indexes it stores in the shared fields.
Imports System.Windows.Forms

Public Class clsOpenTimes

    ''' <summary>
    ''' Connection and grid captured by SetTableStyle for the event handler colValueChanged, which
    ''' receives neither as a parameter.
    ''' </summary>
    Private Shared _typConnection As clsConnectionVars
    Private Shared _grdOpenTimes As DataGrid
    ''' <summary>
    ''' Column positions within TableStyles(0), found by mapping name in SetTableStyle and used to
    ''' read and write grid cells by index.
    ''' </summary>
    Private Shared _iColStartDayID As Integer
    Private Shared _iColEndDayID As Integer
    Private Shared _iColStartDayCode As Integer
    Private Shared _iColStartTime As Integer
    Private Shared _iColEndTime As Integer

    ''' <summary>
    ''' Copies row iRow of the first table into a new cls_OpenTimes. When the DataSet is empty, or
    ''' the emptiness check reports an error, or a column read throws, the caller still gets an
    ''' object, left with its default values.
    ''' </summary>
    Public Shared Function Populate_OpenTimes(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_OpenTimes
        ' Return an empty structure if an error occurs
        Dim typCurrentOpenTimes As New cls_OpenTimes
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    ' No records found
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' iRow must be inside the table, because DatasetIsEmpty only says whether
                    ' there are rows, not how many.
                    Dim drwCurrentDataRow As DataRow = dtsDataset.Tables(0).Rows(iRow)
                    With drwCurrentDataRow
                        typCurrentOpenTimes.ID = CLng(.Item("ID"))
                        typCurrentOpenTimes.Type = CInt(.Item("Type"))
                        typCurrentOpenTimes.SenderReceiverID = CLng(.Item("SenderReceiverID"))
                        typCurrentOpenTimes.StartDayEnum = CInt(.Item("StartDayEnum"))
                        typCurrentOpenTimes.StartDayID = CLng(.Item("StartDayID"))
                        ' Times are parsed by TimeToDate rather than CDate, so the "HH:mm" text
                        ' from GetSQL_OpenTimes, or a loosely typed grid entry, becomes a Date
                        ' dated 1900/01/01. A null or blank time leaves the field at its default.
                        If Not IsDBNull(.Item("StartTime")) Then
                            If Not .Item("StartTime").ToString.Trim = "" Then typCurrentOpenTimes.StartTime = TimeToDate(typConnection, CStr(.Item("StartTime")))
                        End If
                        typCurrentOpenTimes.EndDayEnum = CInt(.Item("EndDayEnum"))
                        typCurrentOpenTimes.EndDayID = CLng(.Item("EndDayID"))
                        If Not IsDBNull(.Item("EndTime")) Then
                            If Not .Item("EndTime").ToString.Trim = "" Then typCurrentOpenTimes.EndTime = TimeToDate(typConnection, CStr(.Item("EndTime")))
                        End If
                        typCurrentOpenTimes.Description = .Item("Description").ToString

                        ' Day codes exist only in DataSets that carry the joined StartDayCode
                        ' column, as GetSQL_OpenTimes produces. EndDayCode is then read without
                        ' its own column check.
                        If dtsDataset.Tables(0).Columns.Contains("StartDayCode") Then
                            If Not IsDBNull(.Item("StartDayCode")) Then typCurrentOpenTimes._StartDayCode = CStr(.Item("StartDayCode"))
                            If Not IsDBNull(.Item("EndDayCode")) Then typCurrentOpenTimes._EndDayCode = CStr(.Item("EndDayCode"))
                        End If
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Return the current structure holding the Open Times details
        Return typCurrentOpenTimes
    End Function

    ''' <summary>
    ''' Replaces all stored times for one Type and SenderReceiverID with the non-deleted rows of
    ''' dtsOpenTimes. Every kept row is stamped with iType and lSenderReceiverID. A set loaded with
    ''' bDefaultOnly (SenderReceiverID 0) can therefore be saved as the times of a specific sender
    ''' or receiver.
    ''' </summary>
    Public Shared Function UpdateOpenTimesDataset(ByVal dtsOpenTimes As DataSet, ByVal iType As Integer, ByVal lSenderReceiverID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolOK As Boolean = False

        Try
            Dim strSQL As String = ""

            Dim typOpenTimes As New cls_OpenTimes
            Try
                ' The delete runs outside any transaction, and each insert later commits
                ' separately. If an insert fails, the rows deleted here are not restored.
                strSQL = " DELETE [OpenTimes] "
                strSQL &= " WHERE "
                strSQL &= " Type = " & iType
                strSQL &= " AND SenderReceiverID = " & lSenderReceiverID
                bolOK = typConnection.dbcConnector.ExecSQL(strSQL)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                strSQL = ""
            End Try
            ' If the delete fails, nothing is inserted, so existing rows are never duplicated.
            If Not bolOK Then Return False

            Dim iCount As Integer
            For iCount = 0 To dtsOpenTimes.Tables(0).Rows.Count - 1
                ' Rows marked Deleted in the DataSet are skipped. Their values cannot be read, and
                ' skipping them drops those entries, since the delete above already removed them
                ' from the table.
                If dtsOpenTimes.Tables(0).Rows(iCount).RowState = DataRowState.Deleted Then Continue For
                ' Populate_OpenTimes is called with the loop index. Deleted rows keep their
                ' position in Rows, so iCount still addresses the same row.
                typOpenTimes = Populate_OpenTimes(dtsOpenTimes, typConnection, iCount)
                typOpenTimes.Type = iType
                typOpenTimes.SenderReceiverID = lSenderReceiverID

                ' A row with no resolved day (StartDayID 0, for example an unmatched or cleared
                ' day code) is not re-inserted and so disappears from the table.
                If typOpenTimes.StartDayID > 0 Then
                    ' Insert Opentime
                    bolOK = clsOpenTimes.InsertOpenTimes(typOpenTimes, typConnection) And bolOK
                End If
            Next
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' bolOK is True only when the delete and every insert run succeeded.
        Return bolOK
    End Function

    ''' <summary>
    ''' Overwrites the row whose ID matches typOpenTimes with all of its fields, inside a
    ''' transaction. The transaction is committed only when the statement succeeds and is rolled
    ''' back on any failure. Unlike InsertOpenTimes, it does not normalise times or day enums.
    ''' </summary>
    Public Shared Function UpdateOpenTimes(ByVal typOpenTimes As cls_OpenTimes, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolOK As Boolean = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_OpenTimes(typOpenTimes, typConnection)
            ' GetSQL_Update_OpenTimes returns an empty string after its own error, and
            ' ExecTransaction then receives that empty statement.
            bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolOK Then
                bolOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bolOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolOK
    End Function

    ''' <summary>
    ''' Prepares the values and inserts one row in its own transaction. Both times are moved onto
    ''' 1900/01/01, keeping only the clock time. Both day enums are taken from the DAYOFWEEK
    ''' parameter's NumField1. Same-day closing times are corrected before GetSQL_Insert_OpenTimes
    ''' builds the statement.
    ''' </summary>
    Public Shared Function InsertOpenTimes(ByVal typOpenTimes As cls_OpenTimes, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolOK As Boolean = False
        Try
            Dim strSQL As String = ""

            Dim typParameter As New ManageParameters.cls_Param
            With typOpenTimes
                .StartTime = CDate(Format(.StartTime, "1900/01/01 HH:mm:ss"))
                .EndTime = CDate(Format(.EndTime, "1900/01/01 HH:mm:ss"))
                ' Set the enumerators
                If .StartDayID > 0 Then
                    ' The enum stored with the row comes from the parameter record of the chosen
                    ' day, not from the DataSet. A StartDayID of 0 keeps whatever StartDayEnum was
                    ' already set.
                    typParameter = typConnection.prmParameters.GetParamClass("DAYOFWEEK", .StartDayID)
                    .StartDayEnum = CInt(typParameter.NumField1)
                End If
                ' A missing end day, or one equal to the start day, makes the entry a same-day
                ' period: end ID and enum are copied from the start.
                If .EndDayID = 0 Or .EndDayID = .StartDayID Then
                    .EndDayID = .StartDayID
                    .EndDayEnum = .StartDayEnum
                Else
                    If .EndDayID > 0 Then
                        typParameter = typConnection.prmParameters.GetParamClass("DAYOFWEEK", .EndDayID)
                        .EndDayEnum = CInt(typParameter.NumField1)
                    End If
                End If


                ' For a same-day period whose closing time is earlier than its opening time, a
                ' closing hour under 12 is read as afternoon. Example: open 09:00, close 05:00
                ' becomes 17:00. Open 13:00, close 11:30 becomes 23:30. A closing hour of 12 or
                ' more is left unchanged, for example open 14:00, close 13:00.
                If typOpenTimes.StartDayID = typOpenTimes.EndDayID Then
                    If typOpenTimes.EndTime < typOpenTimes.StartTime Then
                        If typOpenTimes.EndTime.Hour < 12 Then typOpenTimes.EndTime = typOpenTimes.EndTime.AddHours(12)
                    End If
                End If

            End With

            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_OpenTimes(typOpenTimes, typConnection)
            bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolOK Then
                bolOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bolOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once reported, so the next failure
                ' reported from the connector is not this one.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolOK
    End Function

    ''' <summary>
    ''' Builds the INSERT text with values joined into the string. Dates and text pass through the
    ''' connector's Date2SQL and Str2SQL, and numbers are appended as they are. ID is not written.
    ''' Returns an empty string if building fails.
    ''' </summary>
    Public Shared Function GetSQL_Insert_OpenTimes(ByVal typOpenTimes As cls_OpenTimes, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typOpenTimes
                ' Repeats the 1900/01/01 normalisation, so callers other than InsertOpenTimes also
                ' store only the clock time. Repeating it on an already-normalised time leaves the
                ' time unchanged.
                .StartTime = CDate(Format(.StartTime, "1900/01/01 HH:mm:ss"))
                .EndTime = CDate(Format(.EndTime, "1900/01/01 HH:mm:ss"))
                strSQL = " INSERT INTO [OpenTimes] "
                strSQL &= " ( "
                strSQL &= "  [Type] "
                strSQL &= ", [SenderReceiverID] "
                strSQL &= ", [StartDayEnum] "
                strSQL &= ", [StartTime] "
                strSQL &= ", [StartDayID] "
                strSQL &= ", [EndDayEnum] "
                strSQL &= ", [EndTime] "
                strSQL &= ", [EndDayID] "
                strSQL &= ", [Description] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .Type
                strSQL &= ", " & .SenderReceiverID
                strSQL &= ", " & .StartDayEnum
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartTime)
                strSQL &= ", " & .StartDayID
                strSQL &= ", " & .EndDayEnum
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndTime)
                strSQL &= ", " & .EndDayID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every column except ID from the object, keyed on its ID. An ID of
    ''' 0 produces a statement that matches only a row with ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_OpenTimes(ByVal typOpenTimes As cls_OpenTimes, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typOpenTimes
                strSQL = " UPDATE [OpenTimes] "
                strSQL &= " SET "
                strSQL &= "  [Type] = " & .Type
                strSQL &= ", [SenderReceiverID] = " & .SenderReceiverID
                strSQL &= ", [StartDayEnum] = " & .StartDayEnum
                strSQL &= ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(.StartTime)
                strSQL &= ", [StartDayID] = " & .StartDayID
                strSQL &= ", [EndDayEnum] = " & .EndDayEnum
                strSQL &= ", [EndTime] = " & typConnection.dbcConnector.Date2SQL(.EndTime)
                strSQL &= ", [EndDayID] = " & .EndDayID
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for a single row by ID. UpdateOpenTimesDataset instead deletes by Type and
    ''' SenderReceiverID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_OpenTimes(ByVal typOpenTimes As cls_OpenTimes, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [OpenTimes] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typOpenTimes.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the shared SELECT used by GetOpenTimesDataSet and GetOpenTimes. sCondition is
    ''' appended verbatim, so it must begin with its own WHERE (and may carry an ORDER BY).
    ''' </summary>
    Public Shared Function GetSQL_OpenTimes(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= " OT.[ID] "
            strSQL &= ", OT.[Type] "
            strSQL &= ", OT.[SenderReceiverID] "
            strSQL &= ", OT.[StartDayEnum] "
            ' SQL Server style 108 gives hh:mi:ss, and VARCHAR(5) keeps only hh:mi, so a stored
            ' 09:30:00 is returned as "09:30".
            strSQL &= ", CONVERT (VARCHAR(5), OT.[StartTime], 108) as StartTime "
            strSQL &= ", OT.[StartDayID] "
            strSQL &= ", PDS.Code as StartDayCode "
            strSQL &= ", OT.[EndDayEnum] "
            strSQL &= ", CONVERT (VARCHAR(5), OT.[EndTime], 108) as EndTime "
            strSQL &= ", OT.[EndDayID] "
            strSQL &= ", PDE.Code as EndDayCode "
            strSQL &= ", OT.[Description] "
            strSQL &= " FROM [OpenTimes] as OT "
            ' LEFT JOINs keep rows whose day ID has no Param match, for example 0; their day codes
            ' come back null, which Populate_OpenTimes tolerates.
            strSQL &= " LEFT JOIN Param as PDS ON PDS.ID = OT.StartDayID "
            strSQL &= " LEFT JOIN Param as PDE ON PDE.ID = OT.EndDayID "
            strSQL &= sCondition
            ' The check ignores case, so a caller's "order by" suppresses the default ordering by
            ' day enum and then time.
            If Not sCondition.ToUpper.Contains("ORDER BY") Then strSQL &= " ORDER BY StartDayEnum, StartTime"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the rows of one reference type for either one sender or receiver or, with
    ''' bDefaultOnly, the defaults stored under SenderReceiverID 0. On a query error the error is
    ''' reported and the DataSet is still returned. On an exception the result is Nothing.
    ''' </summary>
    Public Shared Function GetOpenTimesDataSet(ByVal typConnection As clsConnectionVars, _
                                               ByVal eReferenceType As ReferenceType, _
                                               ByVal lReferenceID As Long, _
                                               Optional ByVal bDefaultOnly As Boolean = False) As DataSet
        Dim strSearchClause, strSQL As String
        Dim dtsOpenTimes As DataSet
        Try
            Dim dtsData As DataSet
            strSQL = ""
            strSearchClause = ""

            ' Get the default times for the collection type - ie SenderReceiverID = 0
            strSearchClause = " WHERE Type = " & CInt(eReferenceType)

            If Not bDefaultOnly Then
                ' The extra "<> 0" keeps defaults out of a specific lookup. With lReferenceID 0
                ' the two conditions contradict, so no rows are returned.
                strSearchClause &= " AND SenderReceiverID <> 0"
                strSearchClause &= " AND SenderReceiverID = " & lReferenceID
            Else
                strSearchClause &= " AND SenderReceiverID = " & 0
            End If
            strSQL = GetSQL_OpenTimes(typConnection, strSearchClause)

            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    ' An error occurred while trying to find the record. Handle the error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' SetDefault runs for both empty and non-empty results, so a grid bound to an
                    ' empty set is prepared the same way.
                    gcmlFunction.SetDefault(dtsData, "")
            End Select
            dtsOpenTimes = dtsData

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsOpenTimes
    End Function

    ''' <summary>
    ''' Runs the shared SELECT with the caller's WHERE clause and keeps only the first row. Under
    ''' the default ordering, that is the earliest day enum and time. No match gives a
    ''' default-valued object.
    ''' </summary>
    Public Shared Function GetOpenTimes(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_OpenTimes
        Dim typOpenTimes As New cls_OpenTimes
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_OpenTimes(typConnection, sSearchClause)
            typOpenTimes = Populate_OpenTimes(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typOpenTimes
    End Function

    ''' <summary>
    ''' Builds the grid's column style once and records the grid, the connection and the column
    ''' indexes for later shared use. A grid that already has a table style returns at once and
    ''' keeps the values stored earlier, which may come from a different grid.
    ''' </summary>
    Public Shared Sub SetTableStyle(ByRef grdOpenTimes As DataGrid, ByVal typConnection As clsConnectionVars)
        Try
            If grdOpenTimes.TableStyles.Count > 0 Then Exit Sub
            _grdOpenTimes = grdOpenTimes
            _typConnection = typConnection

            Dim grdTxtID As New ICSGrid.DataGridTextColumn
            Dim grdTxtSenderReceiverID As New ICSGrid.DataGridTextColumn
            Dim grdTxtStartDayCode As New ICSGrid.DataGridTextColumn
            Dim grdTxtStartDayEnum As New ICSGrid.DataGridTextColumn
            Dim grdTxtStartTime As New ICSGrid.DataGridTextColumn
            Dim grdTxtStartDayID As New ICSGrid.DataGridTextColumn
            Dim grdTxtEndDayCode As New ICSGrid.DataGridTextColumn
            Dim grdTxtEndDayEnum As New ICSGrid.DataGridTextColumn
            Dim grdTxtEndTime As New ICSGrid.DataGridTextColumn
            Dim grdTxtEndDayID As New ICSGrid.DataGridTextColumn
            Dim grdTxtDescription As New ICSGrid.DataGridTextColumn

            ' Only the day code and the two time columns get a caption and a non-zero width. The
            ' ID and enum columns are still created so they can be addressed by index.
            gcmlFunction.SetGridCol(grdTxtID, "ID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)
            gcmlFunction.SetGridCol(grdTxtSenderReceiverID, "SenderReceiverID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)

            gcmlFunction.SetGridCol(grdTxtStartDayEnum, "StartDayEnum", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)
            gcmlFunction.SetGridCol(grdTxtStartDayCode, "StartDayCode", "Open Day", 50, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)
            gcmlFunction.SetGridCol(grdTxtStartTime, "StartTime", "Opening Time", 80, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)
            gcmlFunction.SetGridCol(grdTxtStartDayID, "StartDayID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)

            gcmlFunction.SetGridCol(grdTxtEndDayCode, "EndDayCode", "EndDay", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)
            gcmlFunction.SetGridCol(grdTxtEndDayEnum, "EndDayEnum", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)
            gcmlFunction.SetGridCol(grdTxtEndTime, "EndTime", "Closing Time", 80, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)
            gcmlFunction.SetGridCol(grdTxtEndDayID, "EndDayID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)

            gcmlFunction.SetGridCol(grdTxtDescription, "Description", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", ICSGrid.DataGridTextColumn.TextBoxEditType)

            Dim colSearch As DataGridColumnStyle
            ' Assumes SetGridCol placed the columns in TableStyles(0). IndexOf turns each mapping
            ' name into the index later used with grid.Item(row, col).
            Dim gcsGCS As GridColumnStylesCollection = grdOpenTimes.TableStyles(0).GridColumnStyles
            colSearch = gcsGCS.Item("StartDayID")
            _iColStartDayID = gcsGCS.IndexOf(colSearch)
            colSearch = gcsGCS.Item("EndDayID")
            _iColEndDayID = gcsGCS.IndexOf(colSearch)
            colSearch = gcsGCS.Item("StartDayCode")
            _iColStartDayCode = gcsGCS.IndexOf(colSearch)
            colSearch = gcsGCS.Item("StartTime")
            _iColStartTime = gcsGCS.IndexOf(colSearch)
            colSearch = gcsGCS.Item("EndTime")
            _iColEndTime = gcsGCS.IndexOf(colSearch)

            ' Only the editable day-code and time columns react to edits. colValueChanged tells
            ' them apart by the sender's MappingName.
            AddHandler grdTxtStartDayCode.ValueChanged, AddressOf colValueChanged
            AddHandler grdTxtStartTime.ValueChanged, AddressOf colValueChanged
            AddHandler grdTxtEndTime.ValueChanged, AddressOf colValueChanged
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the grid to the DataSet from GetOpenTimesDataSet. "Table" is the default name given to
    ''' the first table a data adapter fills.
    ''' </summary>
    Public Shared Sub SetGrid(ByRef grdOpenTimes As ICSGrid.StdGrid, ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDefaultOnly As Boolean = False)
        Try
            With grdOpenTimes
                .DataSource = GetOpenTimesDataSet(typConnection, eReferenceType, lReferenceID, bDefaultOnly)
                .DataMember = "Table"
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Cleans a cell after it is edited through the grid captured by SetTableStyle. A day code is
    ''' resolved to a DAYOFWEEK parameter ID, and any other column is treated as a time and
    ''' reformatted to HH:mm.
    ''' </summary>
    Private Shared Sub colValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lDayOfWeekID As Long
        Try
            If _grdOpenTimes.ReadOnly Then Exit Sub

            Dim paramCurrent As ManageParameters.cls_Param
            Dim strColName, strCurrentValue As String
            strColName = ""
            strCurrentValue = ""

            With _grdOpenTimes
                strColName = CType(sender, ICSGrid.DataGridTextColumn).MappingName.ToString
                Dim iRow As Integer = .CurrentRowIndex
                Dim iCol As Integer = .CurrentCell.ColumnNumber
                strCurrentValue = .Item(.CurrentCell).ToString
                Select Case strColName
                    Case "StartDayCode"
                        ' The day ID is reset before lookup, so a code that does not match exactly
                        ' one day leaves StartDayID at 0. ValidateGrid then reports message
                        ' clsOpenTimes_1 for that row.
                        _grdOpenTimes.Item(iRow, _iColStartDayID) = 0
                        If strCurrentValue = "" Then
                            ' Clearing the day also clears both times, so a blank row does not
                            ' fail the time checks in ValidateGrid.
                            _grdOpenTimes.Item(iRow, _iColStartTime) = ""
                            _grdOpenTimes.Item(iRow, _iColEndTime) = ""
                        Else
                            ' Only the first three characters are searched, so a typed "Monday" is
                            ' looked up as "Mon".
                            If strCurrentValue.Length > 3 Then strCurrentValue = Left(strCurrentValue, 3)
                            If _typConnection.prmParameters.SearchParamID("DAYOFWEEK", ManageParameters.SearchParam_Types.Code, strCurrentValue, lDayOfWeekID, Nothing) = ManageParameters.RecordsFound.OneRecord Then
                                paramCurrent = _typConnection.prmParameters.GetParamClass("DAYOFWEEK", lDayOfWeekID)
                                _grdOpenTimes.Item(iRow, _iColStartDayID) = lDayOfWeekID
                                ' The cell is rewritten with the parameter's own Code, and the end
                                ' day is set to the same ID, so a new entry starts as a same-day
                                ' period.
                                _grdOpenTimes.Item(iRow, iCol) = paramCurrent.Code
                                _grdOpenTimes.Item(iRow, _iColEndDayID) = lDayOfWeekID
                            End If
                        End If
                    Case Else
                        If strCurrentValue <> "" Then
                            ' For example, typing "9.3" is stored back as "09:30". A blank time is
                            ' left blank for ValidateGrid to report.
                            Dim dtmDateValue As Date = TimeToDate(_typConnection, strCurrentValue)
                            _grdOpenTimes.Item(iRow, iCol) = Format(dtmDateValue, "HH:mm")
                        End If
                End Select
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Parses loose "h[:m[:s]]" text into a Date on 1900/01/01. Dots count as colons. A
    ''' single-digit hour gets a leading zero, while a single-digit minute or second gets a trailing
    ''' zero. If the final CDate fails, the error is reported and 09:00:00 is returned. Example:
    ''' "9.3" becomes "9:3", giving hours "09", minutes "30" and seconds "00", so the result is
    ''' 09:30.
    ''' </summary>
    Public Shared Function TimeToDate(ByVal typConnection As clsConnectionVars, ByVal sTime As String) As Date
        Dim dteTime As Date = CDate("1900/01/01 09:00:00")
        Try
            Dim strHours, strMins As String
            Dim strSecs As String = ""

            ' Replace any dots by : (in case approximation with number pad)
            sTime = sTime.Replace(".", ":")

            ' Extract hours
            Dim icolonpos As Integer
            If sTime.Contains(":") Then
                icolonpos = sTime.IndexOf(":")
                strHours = sTime.Substring(0, icolonpos)
                ' A trailing colon, as in "9:", leaves "0" for the next part, which is later
                ' padded to "00".
                If sTime.Length > icolonpos + 1 Then
                    sTime = sTime.Substring(icolonpos + 1)
                Else
                    sTime = "0"
                End If
            Else
                strHours = sTime
                sTime = "0"
            End If
            If strHours.Length = 1 Then strHours = "0" & strHours
            ' This is a string comparison on the two-digit hour, so any value from "24" to "99"
            ' becomes midnight. Three-digit hours pass through to CDate.
            If strHours >= "24" Then strHours = "00"

            ' Extract minutes
            If sTime.Contains(":") Then
                icolonpos = sTime.IndexOf(":")
                strMins = sTime.Substring(0, icolonpos)
                If sTime.Length > icolonpos + 1 Then
                    sTime = sTime.Substring(icolonpos + 1)
                Else
                    sTime = "0"
                End If
            Else
                strMins = sTime
                sTime = "0"
            End If
            ' Padding on the right treats a lone minute digit as tens: "14:5" becomes 14:50, not
            ' 14:05.
            If strMins.Length = 1 Then strMins &= "0"

            ' Whatever follows the second colon is used as seconds. Input with no second colon has
            ' "0" here, which becomes "00".
            strSecs = sTime
            If strSecs.Length = 1 Then strSecs &= "0"

            dteTime = CDate("1900/01/01 " & strHours & ":" & strMins & ":" & strSecs)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dteTime
    End Function

    ''' <summary>
    ''' Checks each row in turn and stops at the first problem. It shows a message, focuses the grid
    ''' and moves the current cell to the offending column. Checks run in this order: a day code
    ''' that did not resolve to a day ID, then a resolved day without an opening time, then one
    ''' without a closing time. Returns True only when every row passes.
    ''' </summary>
    Public Shared Function ValidateGrid(ByVal dtsOpenTimes As DataSet, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim iRow As Integer
            ' Select() with no filter counts rows in their current state, which excludes deleted
            ' ones. Cells are then read from the grid by position, so grid row n is assumed to be
            ' that same row.
            For iRow = 0 To dtsOpenTimes.Tables(0).Select().Length - 1
                ' Val treats an empty or non-numeric cell as 0, so a missing day ID counts as
                ' unresolved.
                If Val(_grdOpenTimes.Item(iRow, _iColStartDayID).ToString) = 0 And _grdOpenTimes.Item(iRow, _iColStartDayCode).ToString <> "" Then
                    typConnection.chlHandler.MLMsg_Handler("clsOpenTimes_1", MsgBoxStyle.Exclamation)
                    _grdOpenTimes.Focus()
                    _grdOpenTimes.CurrentCell = New DataGridCell(iRow, _iColStartDayCode)
                    Return False
                ElseIf Val(_grdOpenTimes.Item(iRow, _iColStartDayID).ToString) <> 0 And _grdOpenTimes.Item(iRow, _iColStartTime).ToString = "" Then
                    typConnection.chlHandler.MLMsg_Handler("clsOpenTimes_2", MsgBoxStyle.Exclamation)
                    _grdOpenTimes.Focus()
                    _grdOpenTimes.CurrentCell = New DataGridCell(iRow, _iColStartTime)
                    Return False
                ElseIf Val(_grdOpenTimes.Item(iRow, _iColStartDayID).ToString) <> 0 And _grdOpenTimes.Item(iRow, _iColEndTime).ToString = "" Then
                    typConnection.chlHandler.MLMsg_Handler("clsOpenTimes_3", MsgBoxStyle.Exclamation)
                    _grdOpenTimes.Focus()
                    _grdOpenTimes.CurrentCell = New DataGridCell(iRow, _iColEndTime)
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function


End Class
