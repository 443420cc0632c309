' Reads and writes rows of the Param table for a sync process in which rows are matched by a GUID
' column. GetDataToSync checks the sync config's class attributes, then hands off to the config's
' method object. GetSelectDataset builds a chunked SELECT limited to one Param class name. Beside
' each reference NumField it adds the GUID of the referenced row, and it returns the last GUID so
' the next call can continue from there. SyncUpdate runs a per-row IF EXISTS script (update, else
' insert) that GetSQL_Update assembles from GetUpdateSQL and GetInsertSQL. Those two turn the
' carried GUIDs back into local IDs, using the reference rows from clsSync.GetReferenceParams
' (FieldCounter, RefParamID, TableName).
Option Explicit On
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ICS_Security
Imports icsSync
<cls_Sync.Table("Param", SyncType:="DBStructure.clsParamSync")>
Public Class cls_ParamSync
    Inherits ManageParameters.cls_Param
    Implements cls_SyncConfig.ISyncConfigMethod

    Private _GUID As System.Guid
    ''' <summary>
    ''' SyncKey marks GUID as the matching column, so GetUpdateSQL never puts it in the SET list and
    ''' it appears only in WHERE clauses.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, SyncKey:=True)>
    Public Property GUID As System.Guid
        Get
            Return Me._GUID
        End Get
        Set
            Me._GUID = Value
        End Set
    End Property

    Dim _VersionNo As Int64

    ''' <summary>
    ''' Sync:=False keeps VersionNo out of the SELECT, INSERT and SET lists built below.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public Property VersionNo As Long
        Get
            Return _VersionNo
        End Get
        Set(value As Long)
            _VersionNo = value
        End Set
    End Property

    Private _gchlHandler As CentralHandlerLibrary.Handler

    ''' <summary>
    ''' Validates the config and then delegates. If an exception is passed to Err_Handler, no Return
    ''' runs, so the caller receives the function's default value instead of a result.
    ''' </summary>
    Public Function GetDataToSync(typConnection As clsConnectionVars, syncConfig As cls_SyncConfig, chunkSize As Integer, lastSyncGUID As System.Guid, syncFilters As List(Of cls_Sync.SyncFilter), lastSyncDateTime As DateTimeOffset, Optional dteProcessStartTime As DateTimeOffset = Nothing) As cls_Sync.SyncResult
        Try
            Dim SyncResult As New cls_Sync.SyncResult

            ' This branch only writes a console message; the check that follows is what actually
            ' rejects the config.
            If syncConfig.FullClassName.ToUpper = "ICS_Security.cls_FunctionGroup".ToUpper Then
                If syncConfig.SyncConfigClassAttributes Is Nothing Then
                    Console.WriteLine("No attributes")

                End If
            End If

            ' Without class attributes no query runs; the failed result names the class and this
            ' method.
            If syncConfig.SyncConfigClassAttributes Is Nothing Then
                SyncResult.IsSuccessful = False
                SyncResult.Message = syncConfig.FullClassName & " has no class attributes : " & System.Reflection.MethodInfo.GetCurrentMethod.Name
                Return SyncResult
            End If

            If syncConfig.SyncConfigClassAttributes.SyncType Is Nothing Then
                SyncResult.IsSuccessful = False
                SyncResult.Message = syncConfig.FullClassName & " has no class attributes SyncType : " & System.Reflection.MethodInfo.GetCurrentMethod.Name
                Return SyncResult

            End If

            ' Replaces the result object created above with whatever the config's method object
            ' returns, passing the process start time straight through.
            SyncResult = syncConfig.SyncConfigClassMethod.GetSelectDataset(typConnection, syncConfig, chunkSize, lastSyncGUID, syncFilters, lastSyncDateTime, dteProcessStartTime)
            Return SyncResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Produces one result per row of the first table, in row order. An exception while running a
    ''' row is recorded on that row and the loop continues. An error reported by the connector stops
    ''' the batch and returns the results so far, including the failed row.
    ''' </summary>
    Public Function SyncUpdate(typConnection As clsConnectionVars, dsData As DataSet, syncConfig As cls_SyncConfig) As List(Of cls_Sync.SyncResult) Implements cls_SyncConfig.ISyncConfigMethod.SyncUpdate
        Try
            Dim ReturnValue As New List(Of cls_Sync.SyncResult)


            Dim sync As New clsSync
            ' Reference metadata is fetched once per call and shared by every row's SQL.
            Dim params = sync.GetReferenceParams(typConnection, syncConfig.ClassName)

            ' all tables must have a unique column - GUID
            For Each r As DataRow In dsData.Tables(0).Rows
                Dim Result As New cls_Sync.SyncResult
                ' This parse sits outside the per-row Try, so a malformed GUID goes to the outer
                ' handler, and results from earlier rows are not returned.
                Result.GUID = New System.Guid(r("GUID").ToString)

                Dim sqlStatement As String = GetSQL_Update(typConnection, params, r, syncConfig)
                Try
                    Result.SQL = sqlStatement
                    ' GetSQL_Update returns Nothing after handling its own exception; throwing
                    ' here turns that into a failed result for this row.
                    If sqlStatement Is Nothing Then Throw New InvalidOperationException("No SQL statement was built for this row.")
                    ' Clears any earlier error so that an error left by a previous row is not
                    ' blamed on this statement.
                    typConnection.dbcConnector.ClearErrorException()
                    Result.IsSuccessful = typConnection.dbcConnector.ExecSQL(sqlStatement)
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        Result.IsSuccessful = False
                        Result.Message = typConnection.dbcConnector.GetErrorException.ToString
                        ReturnValue.Add(Result)
                        Return ReturnValue
                    End If
                Catch ex As Exception
                    Result.IsSuccessful = False
                    Result.Message = ex.ToString
                End Try
                ReturnValue.Add(Result)
            Next
            Return ReturnValue
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds a script of the form "IF EXISTS (row with this GUID) BEGIN UPDATE … SET … WHERE GUID
    ''' = … END ELSE BEGIN INSERT … END", so one statement either updates or creates the row.
    ''' </summary>
    Public Function GetSQL_Update(typConnection As clsConnectionVars, params As DataTable, row As DataRow, syncConfig As cls_SyncConfig) As String
        Dim sqlStatement As New Text.StringBuilder
        Dim strUpdate As String = String.Empty
        Try
            sqlStatement.AppendLine("IF EXISTS (SELECT [GUID] FROM ")
            sqlStatement.AppendLine(syncConfig.TableName)
            sqlStatement.AppendLine("WHERE GUID = " & typConnection.dbcConnector.Str2SQL(row("GUID").ToString) & ")")

            sqlStatement.AppendLine("BEGIN ")

            sqlStatement.AppendLine("UPDATE")
            sqlStatement.AppendLine(syncConfig.TableName)
            sqlStatement.AppendLine("SET")

            ' Comma-separated "column = value" lines from GetUpdateSQL, with the trailing comma
            ' already removed.
            Dim strUpdateField As String = GetUpdateSQL(typConnection, params, row, syncConfig)
            sqlStatement.AppendLine(strUpdateField)

            sqlStatement.AppendLine(" WHERE ")
            sqlStatement.AppendLine(" GUID = " & typConnection.dbcConnector.Str2SQL(row("GUID").ToString))
            sqlStatement.AppendLine("END ")

            sqlStatement.AppendLine("ELSE ")
            ' The insert text opens with its own BEGIN, which the END appended below closes.
            Dim strinsert As String = GetInsertSQL(typConnection, params, row, syncConfig)
            sqlStatement.AppendLine(strinsert)

            sqlStatement.AppendLine("END")

            Return sqlStatement.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns at most chunkSize rows of one Param class, ordered by ID, plus the GUID to continue
    ''' from. When the config's method object is this class, this is where GetDataToSync ends up.
    ''' </summary>
    Public Function GetSelectDataset(typConnection As clsConnectionVars,
                                             syncConfig As cls_SyncConfig,
                                             chunkSize As Integer,
                                             lastSyncGUID As Guid,
                                             syncFilters As List(Of cls_Sync.SyncFilter),
                                             lastSyncDate As DateTimeOffset,
                                             dteProcessStartTime As DateTimeOffset
                                             ) As cls_Sync.SyncResult Implements cls_SyncConfig.ISyncConfigMethod.GetSelectDataset
        Try
            Dim Result As New cls_Sync.SyncResult
            Dim sync As New clsSync
            ' Checks the configured columns first; if that check fails, its result is returned
            ' unchanged.
            Result = sync.CheckSQLColumnsExists(typConnection, syncConfig)
            If Result.IsSuccessful = False Then
                Return Result
            End If


            Dim sqlStatement As New Text.StringBuilder
            Dim whereclause As New Text.StringBuilder


            sqlStatement.AppendLine("SELECT")
            ' A chunkSize of zero or less omits TOP, so every matching row comes back.
            If chunkSize > 0 Then
                sqlStatement.AppendLine("TOP (" & chunkSize.ToString & ")")
            End If
            For Each cf As cls_Sync.ClassField In syncConfig.SyncConfigClassFields

                Dim strField As String = cf.Name
                Dim fa = cf.FieldAttributes
                ' A non-empty DBFieldName replaces the property name as the column selected and
                ' filtered on.
                If fa.DBFieldName <> String.Empty Then
                    strField = fa.DBFieldName
                End If

                If fa IsNot Nothing AndAlso fa.Sync Then
                    'Condition: cf.FieldAttribute.Sync = True then

                    If fa.GUIDLookup = False Then
                        ' Every selected item ends with a comma; the final one is trimmed after
                        ' the list is complete.
                        sqlStatement.AppendLine(strField & ",")

                    Else
                        ' look up GUIDLookup :  GUID from reference table linked in ClassField.FieldAttributes.GUIDLookupTable

                        sqlStatement.AppendLine(strField & ",")
                        ' Besides the raw ID, adds a column named after the lookup table plus
                        ' "GUID", which GetInsertSQL reads back. For example, GUIDLookupTable
                        ' "Unit" on field UnitID selects UnitID and UnitGUID = (SELECT GUID FROM
                        ' Unit WHERE ID = UnitID).
                        sqlStatement.AppendLine(fa.GUIDLookupTable.ToString.Trim & "GUID = ( SELECT GUID FROM " & fa.GUIDLookupTable & " WHERE ID = " & strField & " ),")

                    End If

                End If

                ' A filter applies only when exactly one sync filter matches FilterName, ignoring
                ' case; zero or several matches add no condition. It also applies only for numeric
                ' or Boolean fields with a DBFieldName. The filter value is a GUID, which is
                ' turned into an ID through GUIDLookupTable.
                If fa.FilterName <> String.Empty Then
                    Dim matchedSyncfilters = syncFilters.Where(Function(f) f.FieldName.ToUpper = fa.FilterName.ToUpper).ToList
                    If matchedSyncfilters.Count = 1 Then
                        Dim f = matchedSyncfilters.Item(0)

                        If fa.DBFieldName <> String.Empty Then
                            Select Case cf.FieldType
                                Case GetType(Int64), GetType(Int32), GetType(Double), GetType(Boolean), GetType(Decimal)
                                    If whereclause.Length > 0 Then whereclause.AppendLine("AND")
                                    whereclause.AppendLine(strField & " = ( SELECT ID FROM " & cf.FieldAttributes.GUIDLookupTable & " WHERE GUID = " & typConnection.dbcConnector.Str2SQL(f.Value.ToString) & ")")
                            End Select

                        End If

                    End If
                End If
            Next

            ' The referenced row's GUID beside each reference NumField, which GetInsertSQL and GetUpdateSQL read
            ' as NumFieldNGUID: from PARAM when the field names a group, otherwise from its table.
            For Each drwReference As DataRow In sync.GetReferenceParams(typConnection, syncConfig.ClassName).Rows
                ' Adds one correlated subquery per reference row; the GUID comes back as text, and
                ' NULL when no referenced row matches. For example, FieldCounter 3 yields a column
                ' NumField3GUID.
                sqlStatement.AppendLine("NumField" & drwReference("FieldCounter").ToString & "GUID = ( SELECT CAST(r.GUID AS VARCHAR(100)) FROM [" & If(CLng(drwReference("RefParamID")) > 0, "PARAM", drwReference("TableName").ToString) & "] AS r WHERE r.ID = Param.NumField" & drwReference("FieldCounter").ToString & " ),")
            Next

            ' A default DateTimeOffset has year 1, so this test tells whether a start time was
            ' passed; if one was, every row gets it as a constant ProcessStartTime column.
            If dteProcessStartTime.Year > 1 Then
                sqlStatement.AppendLine("CAST('" & dteProcessStartTime.ToString("yyyy-MM-dd HH:mm:ss zzz", CultureInfo.InvariantCulture) & "' AS DateTimeOffset) AS ProcessStartTime,")
            End If

            ' Removes the last comma along with the first character of the newline. With a
            ' two-character newline, "X,\r\n" becomes "X\n".
            sqlStatement.Remove(sqlStatement.Length - Environment.NewLine.Length - 1, Environment.NewLine.Length)

            sqlStatement.AppendLine(" FROM ")
            sqlStatement.AppendLine(syncConfig.SyncConfigClassAttributes.Name)

            ' Continues after the previous chunk by taking rows whose ID is above that of the row
            ' with the last returned GUID; this relies on the ORDER BY ID below.
            If lastSyncGUID <> Guid.Empty Then
                If whereclause.Length > 0 Then whereclause.AppendLine("AND")
                whereclause.AppendLine("ID > " & "(SELECT ID FROM " & syncConfig.SyncConfigClassAttributes.Name & " WHERE GUID = '" & lastSyncGUID.ToString & "')")
            End If

            ' A default DateTimeOffset adds no time filter. DATEADD adds one second, so with a
            ' last sync at 10:00:00 only rows updated at 10:00:01 or later are returned.
            If lastSyncDate <> Nothing Then
                If whereclause.Length > 0 Then whereclause.AppendLine("AND")
                whereclause.AppendFormat("[" & syncConfig.SyncConfigClassAttributes.Name & "].UpdateDateTimeOffset >= DATEADD(s,1,CONVERT(datetimeoffset,'{0}'))" & vbNewLine, lastSyncDate.ToString("yyyy-MM-dd HH:mm:ss zzz", CultureInfo.InvariantCulture))
            End If

            ' The Param class-name condition is always applied; any other conditions are joined in
            ' front of it with AND.
            sqlStatement.AppendLine(" WHERE ")
            If whereclause.Length > 0 Then
                sqlStatement.AppendLine(whereclause.ToString)
                sqlStatement.AppendLine(" AND ")
            End If
            sqlStatement.AppendLine("Param = " & typConnection.dbcConnector.Str2SQL(syncConfig.ClassName))

            ' Ordering by ID makes the last row of a chunk the highest ID, which the continuation
            ' filter relies on.
            sqlStatement.AppendLine("ORDER BY ID ASC")

            Dim sql = sqlStatement.ToString

            Dim ds = typConnection.dbcConnector.GetDataSet(sql)

            Dim lastGUID As System.Guid = Guid.Empty
            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)

                ' A GUID to continue from is returned only when the chunk came back full. With
                ' chunkSize 500, 500 rows give the last row's GUID, while 320 rows (or a chunkSize
                ' of 0) give Guid.Empty.
                If dt.Rows.Count > 0 And dt.Rows.Count = chunkSize Then
                    lastGUID = CType(dt.Rows(dt.Rows.Count - 1)("GUID"), Guid)
                End If
            End If

            Result.Data = ds
            Result.LastSyncGUID = lastGUID
            Result.IsSuccessful = True
            Return Result
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds "BEGIN INSERT INTO table (columns) VALUES (values)" with no closing END, because
    ''' GetSQL_Update supplies it. Column names and row values are both taken from cf.Name.
    ''' </summary>
    Private Function GetInsertSQL(typConnection As clsConnectionVars, params As DataTable, row As DataRow, syncConfig As cls_SyncConfig) As String
        Dim sqlStatement As New System.Text.StringBuilder
        Dim fieldList As New System.Text.StringBuilder
        Dim valueList As New System.Text.StringBuilder
        Try
            sqlStatement.AppendLine("BEGIN ")
            sqlStatement.AppendLine("INSERT INTO " & syncConfig.TableName)
            fieldList.AppendLine("(")
            valueList.AppendLine("VALUES (")
            For Each cf As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                Dim fa = cf.FieldAttributes
                If fa IsNot Nothing AndAlso fa.Sync Then
                    fieldList.Append(cf.Name & ",")

                    If row(cf.Name) Is DBNull.Value Then
                        valueList.Append("NULL,")
                    Else
                        Dim strValue As String = row(cf.Name).ToString

                        ' For NumField columns the digits in the name select the reference row;
                        ' for example, NumField12 pairs with FieldCounter 12. A positive value is
                        ' replaced by a subquery that finds the local ID from NumField12GUID. A
                        ' zero or negative value is inserted as 0, and a NumField with no
                        ' reference row is written as its plain number.
                        If cf.Name.ToUpper.StartsWith("NumField".ToUpper) Then
                            Dim fieldCount As String = Regex.Match(cf.Name, "\d+").Value
                            Dim param = (From p In params.AsEnumerable Where CInt(p("FieldCounter")) = fieldCount).FirstOrDefault
                            If param IsNot Nothing Then
                                If CDbl(strValue) > 0 Then
                                    Dim GUID = row("NumField" & fieldCount & "GUID").ToString
                                    Dim tableName As String = ""
                                    ' A positive RefParamID means the NumField points at another
                                    ' Param row, so the ID is looked up in PARAM; otherwise it
                                    ' comes from the reference's own table.
                                    If param("RefParamID") > 0 Then
                                        tableName = "PARAM"
                                    Else
                                        tableName = CStr(param("TableName"))
                                    End If
                                    valueList.Append(" ( SELECT ID FROM [" & tableName & "] WHERE GUID = " & typConnection.dbcConnector.Str2SQL(GUID) & "),")
                                Else
                                    valueList.Append(" 0,")
                                End If
                            Else
                                valueList.Append(Num2SQL(row(cf.Name)) & " ,")
                            End If
                        ElseIf fa.GUIDLookup = False Then
                            ' Values are formatted by the field's declared type: numbers
                            ' invariantly through Num2SQL, and strings, GUIDs and YesNoType quoted
                            ' by Str2SQL.
                            Select Case cf.FieldType
                                Case GetType(Int64), GetType(Int32), GetType(Double)
                                    valueList.Append(Num2SQL(row(cf.Name)) & ",")
                                Case GetType(String)
                                    valueList.Append(typConnection.dbcConnector.Str2SQL(CStr(row(cf.Name))) & ",")
                                Case GetType(DateTime)
                                    valueList.Append(typConnection.dbcConnector.Date2SQL(CDate(row(cf.Name))) & ",")
                                Case GetType(System.Guid)
                                    valueList.Append(typConnection.dbcConnector.Str2SQL(row(cf.Name).ToString) & ",")
                                Case GetType(DBConnector.YesNoType)
                                    valueList.Append(typConnection.dbcConnector.Str2SQL(CStr(row(cf.Name))) & ",")
                            End Select
                        Else
                            ' Resolves the lookup-table GUID column produced by GetSelectDataset
                            ' to the local ID of that row.
                            valueList.Append(" (SELECT ID FROM " & fa.GUIDLookupTable & " WHERE GUID = " & typConnection.dbcConnector.Str2SQL(CStr(row(fa.GUIDLookupTable.ToString.Trim & "GUID"))) & "),")
                        End If
                    End If

                ElseIf fa.LastSync Then
                    fieldList.Append(cf.Name & ",")
                    valueList.Append(" GetDate(" & "),")
                End If
            Next
            ' Every appended item ends with a comma, so trimming one character from each list
            ' removes the last one before the brackets close.
            fieldList.Remove(fieldList.Length - 1, 1)
            valueList.Remove(valueList.Length - 1, 1)

            sqlStatement.AppendLine(fieldList.ToString & ")")
            sqlStatement.AppendLine(valueList.ToString & ")")


            Return sqlStatement.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the SET list: one "column = value," line per synced field that is neither SyncKey nor
    ''' LastSync, while synced LastSync fields get GetDate(). Unlike GetInsertSQL, a reference
    ''' NumField with a value of 0 or less keeps its own number here.
    ''' </summary>
    Private Function GetUpdateSQL(typConnection As clsConnectionVars, params As DataTable, row As DataRow, syncConfig As cls_SyncConfig) As String
        Dim sqlStatement As New Text.StringBuilder
        Try

            For Each cf As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                Dim fa As cls_Sync.Field = cf.FieldAttributes
                If fa IsNot Nothing AndAlso fa.Sync And fa.SyncKey = False And fa.LastSync = False Then
                    If row(cf.Name) Is DBNull.Value Then
                        sqlStatement.AppendLine(cf.Name & " = NULL,")
                    Else
                        Dim strTemp As String = CStr(row(cf.Name))
                        If cf.Name.ToUpper.StartsWith("NumField".ToUpper) Then
                            Dim fieldCount As String = Regex.Match(cf.Name, "\d+").Value
                            Dim param = (From p In params.AsEnumerable Where CInt(p("FieldCounter")) = fieldCount).FirstOrDefault()
                            If param IsNot Nothing Then
                                ' Only positive reference values are remapped through the carried
                                ' GUID.
                                If CDbl(strTemp) > 0 Then
                                    Dim GUID = row("NumField" & fieldCount & "GUID").ToString
                                    Dim tableName As String = ""
                                    If param("RefParamID") > 0 Then
                                        tableName = "PARAM"
                                    Else
                                        tableName = CStr(param("TableName"))
                                    End If
                                    sqlStatement.AppendLine(cf.Name & " = ( SELECT ID FROM [" & tableName & "] WHERE GUID = " & typConnection.dbcConnector.Str2SQL(GUID) & "),")
                                Else
                                    sqlStatement.AppendLine(cf.Name & " = " & Num2SQL(row(cf.Name)) & ",")
                                End If
                            Else
                                sqlStatement.AppendLine(cf.Name & " = " & Num2SQL(row(cf.Name)) & ",")
                            End If
                        Else
                            Select Case cf.FieldType
                                Case GetType(Int64), GetType(Int32), GetType(Double)
                                    sqlStatement.AppendLine(cf.Name & " = " & Num2SQL(row(cf.Name)) & ",")
                                ' String, Guid and YesNoType values are all quoted by Str2SQL from
                                ' the row's string form.
                                Case GetType(String), GetType(System.Guid), GetType(DBConnector.YesNoType)
                                    sqlStatement.AppendLine(cf.Name & " = " & typConnection.dbcConnector.Str2SQL(strTemp) & ",")
                                Case GetType(DateTime)
                                    sqlStatement.AppendLine(cf.Name & " = " & typConnection.dbcConnector.Date2SQL(CDate(strTemp)) & ",")
                            End Select
                        End If

                    End If
                ElseIf fa.LastSync And fa.Sync Then
                    sqlStatement.AppendLine(cf.Name & " = GetDate(" & "),")
                End If
            Next
            ' Same trim as in GetSelectDataset: "X,\r\n" becomes "X\n", which drops the last comma
            ' before the WHERE clause.
            sqlStatement.Remove(sqlStatement.Length - Environment.NewLine.Length - 1, Environment.NewLine.Length)

            Return sqlStatement.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Writes a number with the invariant culture so the decimal separator is always a dot.
    ''' Integers and Decimal are written as they are, and Single or Double use the round-trip "R"
    ''' format. Any other type, such as a string, is parsed as a current-culture number, thousands
    ''' separators allowed, then rewritten. Under a culture using comma decimals, "1.234,5" becomes
    ''' "1234.5". Callers pass only non-DBNull values.
    ''' </summary>
    Private Shared Function Num2SQL(value As Object) As String
        Select Case Type.GetTypeCode(value.GetType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Decimal
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            Case TypeCode.Single, TypeCode.Double
                Return Convert.ToDouble(value).ToString("R", CultureInfo.InvariantCulture)
            Case Else
                Return Double.Parse(CStr(value), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture).ToString("R", CultureInfo.InvariantCulture)
        End Select
    End Function
End Class
