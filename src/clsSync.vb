' Moves table rows between databases for synchronisation, driven by the field and class attributes
' of a cls_SyncConfig. On the sending side, GetDataToSync checks the config and calls the config's
' ISyncConfigMethod, whose GetSelectDataset here builds a chunked SELECT that adds GUID columns
' for foreign keys, applies sync filters and resumes after the last GUID and update time. On the
' receiving side, SyncUpdate turns each row into an update-or-insert batch through GetSQL_Update,
' GetUpdateSQL and GetInsertSQL, turning those GUID columns back into local IDs. Param rows take
' their own path through GetParamSyncSQL and the reference-table helpers, and the Update subs
' store sync watermarks in SyncConfig. Most methods report exceptions to a handler and then return
' their type's default value.
Imports DBConnector
Imports icsSync
Imports icsSync.cls_Sync
Imports CentralHandlerLibrary
Imports Newtonsoft.Json
Imports System.Text
Imports System.ComponentModel

<Serializable>
Public Class clsSync
    Implements cls_SyncConfig.ISyncConfigMethod
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Handler used by the methods that receive no clsConnectionVars (PropertyChangedEventHandler,
    ''' IsDBVersionInValid, GetSQLSelectTableJoins); the other methods report to
    ''' typConnection.chlHandler.
    ''' </summary>
    Private _gchlHandler As Handler
    ''' <summary>
    ''' Format for every DateTimeOffset written into SQL text; the zzz part keeps the UTC offset in
    ''' the literal, so the value converted to datetimeoffset on the server carries its original
    ''' offset.
    ''' </summary>
    Const formatDateTimeOffset As String = "yyyy-MM-dd HH:mm:ss zzz"

#Region "Is Symc Config CLass Required"

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for the given property name; an exception thrown by a subscriber goes
    ''' to the class handler.
    ''' </summary>
    Public Function PropertyChangedEventHandler(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "GetDataToSync"

    ''' <summary>
    ''' Use to get a chunk of data that is ready to be sent across from the client to the server.  The data is retrieved filtered on the 
    ''' last record previously sent and acknowledged by the server
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="syncConfig"></param>
    ''' <param name="chunkSize">The maximum number of rows the sync function will return</param>
    ''' <param name="lastSyncGUID"></param>
    ''' <returns>A DataTable and the last ID send for the chunk</returns>
    ''' <remarks></remarks>
    Public Function GetDataToSync(ByVal typConnection As clsConnectionVars, ByVal syncConfig As cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal syncFilters As List(Of SyncFilter), ByVal lastSyncDateTime As DateTimeOffset, Optional ByVal dteProcessStartTime As DateTimeOffset = Nothing) As cls_Sync.SyncResult
        Try
            Dim syncResult As New SyncResult
            ' Each of the three guards returns an unsuccessful result, with a message naming the
            ' class and this method, before the missing attribute or method object is used.
            If syncConfig.SyncConfigClassAttributes Is Nothing Then
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName + " has no class attributes : " + System.Reflection.MethodBase.GetCurrentMethod.Name
                Return syncResult
            End If

            If syncConfig.SyncConfigClassAttributes.SyncType Is Nothing Then
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName + " has no class attributes SyncType : " + System.Reflection.MethodBase.GetCurrentMethod.Name
                Return syncResult
            End If

            If syncConfig.SyncConfigClassMethod Is Nothing Then
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName + " does not have a SyncConfigClassMethod : " + System.Reflection.MethodBase.GetCurrentMethod.Name
                Return syncResult
            End If

            ' Dispatches to whatever ISyncConfigMethod the config holds, which may be this class
            ' or another implementation, and returns its result unchanged.
            syncResult = syncConfig.SyncConfigClassMethod.GetSelectDataset(typConnection, syncConfig, chunkSize, lastSyncGUID, syncFilters, lastSyncDateTime, dteProcessStartTime)

            Return syncResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function



    ''' <summary>
    ''' Builds and runs one SELECT for the synced table. The select list and the extra joins grow
    ''' field by field, filter conditions collect in stbSQLFilters, and the watermark conditions are
    ''' added after the loop. Rows come back ordered by ID, so the ID-greater-than-last-GUID
    ''' condition pages through the table chunk by chunk.
    ''' </summary>
    Public Function GetSelectDataset(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal syncFilters As List(Of SyncFilter), ByVal lastSyncDateTime As DateTimeOffset, ByVal dteProcessStartTime As DateTimeOffset) As cls_Sync.SyncResult Implements cls_SyncConfig.ISyncConfigMethod.GetSelectDataset

        Try
            Dim syncResult As New SyncResult
            Dim stbExtraJoins As New StringBuilder
            ' Stops before any SQL is built when a configured sync column is missing from the
            ' table, returning the check's result with its message.
            syncResult = CheckSQLColumnsExists(typConnection, syncConfig)
            If syncResult.IsSuccessful = False Then
                Return syncResult
            End If

            Dim sbSelectSQL As New StringBuilder
            Dim stbSQLFilters As New StringBuilder
            sbSelectSQL.AppendLine("SELECT")

            ' A chunkSize of zero or less omits TOP, so every matching row is returned.
            If chunkSize > 0 Then
                sbSelectSQL.AppendLine("TOP (" + chunkSize.ToString + ")")
            End If
            ' Each select item added in this loop ends with a comma. The UpdateDateTimeOffset item
            ' appended after the loop has none and closes the list.
            For Each methodTypeOfForField As ClassField In syncConfig.SyncConfigClassFields

                Dim strFieldName As String = methodTypeOfForField.Name

                Dim fieldAttributes As Field = methodTypeOfForField.FieldAttributes

                ' DBFieldName, when set, replaces the property name as the column name in the SQL
                ' generated for this field.
                If fieldAttributes.DBFieldName <> String.Empty Then
                    strFieldName = fieldAttributes.DBFieldName
                End If
                If Not fieldAttributes Is Nothing Then
                    If fieldAttributes.Sync Then
                        sbSelectSQL.Append("[" + syncConfig.SyncConfigClassAttributes.Name + "].")
                        ' A field with LookUpFieldName holds an ID whose target table depends on
                        ' another field. Besides the raw column, GetSQL_Get2PartKeyGUID adds
                        ' <Name>GUID and <Name>Table items and the joins they need, and the
                        ' receiving side reads both columns.
                        If fieldAttributes.LookUpFieldName <> "" Then
                            sbSelectSQL.AppendLine("[" + strFieldName + "],")
                            sbSelectSQL.AppendLine(GetSQL_Get2PartKeyGUID(methodTypeOfForField, syncConfig, stbExtraJoins, typConnection))

                        Else
                            If Not fieldAttributes.GUIDLookup = True Then
                                sbSelectSQL.AppendLine("[" + strFieldName + "],")
                            Else
                                'The field has a Look up and is not a parent field (therefore we need both GUID and ID)


                                sbSelectSQL.AppendLine("[" + strFieldName + "],")

                                ' For PARAM tables the GUID comes from a correlated subquery. For
                                ' other tables a LEFT JOIN is added under the alias
                                ' <table>_<field>, so two fields pointing to the same table get
                                ' separate joins. Example: field OwnerID looked up in table Staff
                                ' yields alias [Staff_OwnerID] and output column [OwnerIDGUID]; a
                                ' NULL or unmatched ID gives a NULL GUID.
                                If fieldAttributes.GUIDLookupTable.StartsWith("PARAM") Then
                                    sbSelectSQL.AppendLine("[" + strFieldName.Trim + "GUID] = ( SELECT GUID FROM [" + fieldAttributes.GUIDLookupTable + "] WHERE ID = [" + syncConfig.SyncConfigClassAttributes.Name + "]." + strFieldName + " ),")
                                Else
                                    sbSelectSQL.AppendLine("[" + fieldAttributes.GUIDLookupTable + "_" + strFieldName.Trim + "].GUID AS [" + strFieldName.Trim + "GUID], ")
                                    stbExtraJoins.AppendLine("LEFT JOIN [" + fieldAttributes.GUIDLookupTable + "] AS [" + fieldAttributes.GUIDLookupTable + "_" + strFieldName.Trim() + "]")
                                    stbExtraJoins.AppendLine(" ON [" + fieldAttributes.GUIDLookupTable + "_" + strFieldName.Trim() + "].ID = [" + syncConfig.SyncConfigClassAttributes.Name + "].[" + strFieldName + "]")
                                End If

                            End If
                        End If
                    End If
                End If

                ' A field's filter applies only when exactly one SyncFilter has a FieldName equal
                ' to its FilterName, compared case-insensitively. With no match or several
                ' matches, no condition is added.
                If fieldAttributes.FilterName <> String.Empty Then
                    Dim getParent As List(Of SyncFilter) = syncFilters.Where(Function(f) f.FieldName.ToUpper = fieldAttributes.FilterName.ToUpper).ToList
                    If getParent.Count = 1 Then
                        Dim filter As SyncFilter = getParent.Item(0)
                        ' The connector to earlier conditions is OR when this field's
                        ' GUIDLookupTable is the synced table itself, and AND otherwise. In the
                        ' combined text SQL gives AND higher precedence than OR.
                        If stbSQLFilters.Length > 0 Then
                            'This change needed for Needing new FILTERS that use the parent table.
                            ' Fix is applied bc the SyncFilter class filterName is not matching OrigTableName.. should be just Field name.
                            If syncConfig.SyncConfigClassAttributes.Name.ToUpper = methodTypeOfForField.FieldAttributes.GUIDLookupTable.ToUpper Then
                                stbSQLFilters.AppendLine("OR")
                            Else
                                stbSQLFilters.AppendLine("AND")
                            End If
                        End If
                        Dim TypeOfFor As Type = methodTypeOfForField.FieldType

                        ' Only fields whose CLR type is Int64, Int32, Double, Boolean or Decimal
                        ' produce a condition. The column must equal the ID of the lookup-table
                        ' row whose GUID is the filter value, or be 0 when FilterIncludeUnlinked
                        ' is set. Example: filter value G on field DepotID with lookup table Depot
                        ' gives DepotID = ( SELECT ID FROM [Depot] WHERE GUID = 'G').
                        Select Case TypeOfFor
                            Case GetType(Int64), GetType(Int32), GetType(Double), GetType(Boolean), GetType(Decimal)
                                stbSQLFilters.AppendLine(" ( ")
                                stbSQLFilters.Append("[" + syncConfig.SyncConfigClassAttributes.Name + "].")
                                stbSQLFilters.AppendLine(strFieldName + " = ( SELECT ID FROM [" + methodTypeOfForField.FieldAttributes.GUIDLookupTable + "] WHERE GUID = '" + filter.Value.ToString + "')")
                                If fieldAttributes.FilterIncludeUnlinked Then
                                    stbSQLFilters.AppendLine(" OR ")
                                    stbSQLFilters.AppendLine(strFieldName + "=0")
                                End If
                                stbSQLFilters.AppendLine(" ) ")
                        End Select
                    End If
                End If
                ' Filters defined on the dependent classes' fields are applied through this
                ' field's join. The first SyncFilter matching each such FilterName restricts the
                ' column of the same name on the alias [<GUIDLookupTable>_<field>]. That alias
                ' exists only when the non-PARAM GUID lookup branch above added the join.
                If fieldAttributes.UseParentFilter Then 'the reval field has a value need to check parent fields for that value 
                    'look up the for classes that we need to filter by
                    For Each classCnfgClass As cls_SyncConfig In syncConfig.SyncConfigDependantClasses
                        'look through the fields in the class for filters
                        For Each classCnfgField As ClassField In classCnfgClass.SyncConfigClassFields
                            If classCnfgField.FieldAttributes.FilterName <> "" Then
                                Dim getParent As List(Of SyncFilter) = syncFilters.Where(Function(f) f.FieldName.ToUpper = classCnfgField.FieldAttributes.FilterName.ToUpper).ToList
                                If getParent.Count > 0 Then
                                    Dim filter As SyncFilter = getParent.Item(0)
                                    If stbSQLFilters.Length > 0 Then
                                        stbSQLFilters.AppendLine("AND")
                                    End If
                                    ' The type test uses this field's type, not the dependent
                                    ' class field's type.
                                    Dim TypeOfFor As Type = methodTypeOfForField.FieldType

                                    Select Case TypeOfFor
                                        Case GetType(Int64), GetType(Int32), GetType(Double), GetType(Boolean), GetType(Decimal)
                                            stbSQLFilters.AppendLine(" ( ")
                                            stbSQLFilters.Append("[" + fieldAttributes.GUIDLookupTable + "_" + strFieldName.Trim + "].")
                                            stbSQLFilters.AppendLine(classCnfgField.Name + " = ( SELECT ID FROM [" + classCnfgField.FieldAttributes.GUIDLookupTable + "] WHERE GUID = '" + filter.Value.ToString + "')")
                                            If fieldAttributes.FilterIncludeUnlinked Then
                                                stbSQLFilters.AppendLine(" OR ")
                                                stbSQLFilters.Append("[" + fieldAttributes.GUIDLookupTable + "_" + strFieldName.Trim + "].")
                                                stbSQLFilters.AppendLine(classCnfgField.Name + "=0")
                                            End If
                                            stbSQLFilters.AppendLine(" ) ")
                                    End Select
                                End If
                            End If
                        Next
                    Next
                End If

            Next

            ' A DateTimeOffset left at its default has year 1, so the constant ProcessStartTime
            ' column is added only when a start time was passed.
            If dteProcessStartTime.Year > 1 Then
                sbSelectSQL.AppendLine("CAST('" & dteProcessStartTime.ToString(formatDateTimeOffset) & "' AS DateTimeOffset) AS ProcessStartTime,")
            End If

            ' Appended unconditionally and without a trailing comma, so it closes the select list.
            ' GetUpdateSQL and GetInsertSQL read this column from every row they receive.
            sbSelectSQL.AppendLine(" [" + syncConfig.SyncConfigClassAttributes.Name + "].UpdateDateTimeOffset ")
            sbSelectSQL.AppendLine(" FROM ")
            sbSelectSQL.AppendLine("[" + syncConfig.SyncConfigClassAttributes.Name + "]")
            sbSelectSQL.AppendLine(stbExtraJoins.ToString)

            'Create sql update sections of Where clause
            If Not lastSyncDateTime = Nothing Then
                If stbSQLFilters.Length > 0 Then
                    stbSQLFilters.AppendLine("AND")
                End If
                ' Rows qualify from one second after the last sync time. Example: a last sync of
                ' 10:00:00 +00:00 selects rows updated at 10:00:01 or later, so a row updated at
                ' 10:00:00.5 is not picked up.
                stbSQLFilters.AppendFormat("[" + syncConfig.SyncConfigClassAttributes.Name + "].UpdateDateTimeOffset >= DATEADD(s,1,CONVERT(datetimeoffset,'{0}'))" + vbCrLf, lastSyncDateTime.ToString(formatDateTimeOffset))

            End If

            ' Resumes after the last row of the previous chunk: only IDs greater than that GUID's
            ' row qualify, which together with ORDER BY ID gives the next chunk. If no row has
            ' that GUID, the subquery is NULL and no row qualifies.
            If Not lastSyncGUID = Nothing Then
                If stbSQLFilters.Length > 0 Then
                    stbSQLFilters.AppendLine("AND")
                End If
                stbSQLFilters.AppendLine("[" + syncConfig.SyncConfigClassAttributes.Name + "].ID > (SELECT ID FROM [" + syncConfig.SyncConfigClassAttributes.Name + "] WHERE GUID = '" + lastSyncGUID.ToString + "')")
            End If

            If stbSQLFilters.Length > 0 Then
                sbSelectSQL.AppendLine(" WHERE ")
                sbSelectSQL.AppendLine(stbSQLFilters.ToString)
            End If

            sbSelectSQL.AppendLine("ORDER BY [" + syncConfig.SyncConfigClassAttributes.Name + "].ID ASC")

            Dim strSQL As String = sbSelectSQL.ToString
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' On a query error, the class, warehouse and database are appended to the ExtraInfo
            ' entry of the connector's exception before it is reported. The failure message
            ' carries the class name.
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.Error Then
                typConnection.dbcConnector.GetErrorException.Data("ExtraInfo") &= "Table being synced was: " & syncConfig.FullClassName + ", for warehouse: " + syncConfig.WarehouseCode + " in database: " + typConnection.dbcConnector.DatabaseName
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName & ": " & typConnection.dbcConnector.GetErrorException.Message
                Return syncResult
            End If
            Dim lastgetsyncguid As Guid = Guid.Empty

            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                ' LastSyncGUID is set only when the chunk came back full, which means more rows
                ' may follow; otherwise the caller gets Guid.Empty. Example: chunkSize 500 with
                ' 500 rows returns the 500th row's GUID, 320 rows return Guid.Empty, and chunkSize
                ' 0 never matches a non-empty count.
                If dt.Rows.Count > 0 And dt.Rows.Count = chunkSize Then
                    ' The GUID column must be among the synced fields, since only those fields and
                    ' UpdateDateTimeOffset are selected.
                    lastgetsyncguid = CType(dt.Rows(dt.Rows.Count - 1)("GUID"), Guid)

                End If
                For Each r As DataRow In dt.Rows
                    syncResult.SyncResultGUIDs.Add(Guid.Parse(r("GUID").ToString))
                Next
            End If

            syncResult.Data = ds
            syncResult.LastSyncGUID = lastgetsyncguid
            syncResult.IsSuccessful = True

            Return syncResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Builds the select items for a field whose ID points into one of several tables, chosen per
    ''' row through Param reference data. It finds the field named by LookUpFieldName (the key
    ''' field) and joins Param as [&lt;field&gt;KeyParam] on that field's value and a Param code
    ''' taken from LookupTableName. It then joins Param as [&lt;field&gt;RefTable] to get the target
    ''' table name. Each dependent class of the key field gets a LEFT JOIN that matches only when
    ''' RefTable.Description is that class name, and the returned text COALESCEs their GUIDs into
    ''' &lt;field&gt;GUID and exposes the table name as &lt;field&gt;Table.
    ''' </summary>
    Public Function GetSQL_Get2PartKeyGUID(ByVal classField As cls_Sync.ClassField, syncConfig As cls_SyncConfig, ByRef stbExtraJoins As System.Text.StringBuilder, ByVal typConnection As clsConnectionVars) As String

        ' This method has no Try block, so a missing key field or a LookupTableName without a dot
        ' throws into GetSelectDataset's handler.
        Dim triedParentTableKey As cls_Sync.ClassField = syncConfig.SyncConfigClassFields.Where(Function(field) field.Name = classField.FieldAttributes.LookUpFieldName).FirstOrDefault
        stbExtraJoins.Append(" LEFT JOIN Param AS [" + classField.Name + "KeyParam] ON [" + classField.Name + "KeyParam].[" + triedParentTableKey.FieldAttributes.LookupTableFieldName + "] =  [")
        stbExtraJoins.Append(syncConfig.SyncConfigClassAttributes.Name + "].[" + triedParentTableKey.Name + "]")
        ' The Param code is the part of LookupTableName between the first and second dot; for
        ' example, 'x.TYPES' restricts the join to Param = 'TYPES'.
        stbExtraJoins.AppendLine(" AND [" + classField.Name + "KeyParam].Param = '" + triedParentTableKey.FieldAttributes.LookupTableName.Split(".")(1) + "'")

        stbExtraJoins.Append(" LEFT JOIN Param AS [" + classField.Name + "RefTable] ON [" + classField.Name + "RefTable].ID = [")
        stbExtraJoins.AppendLine(classField.Name + "KeyParam]." + triedParentTableKey.FieldAttributes.LookupReferenceTableFieldName)


        Dim cntParentClasses As Integer = 0
        Dim strSqlCoalesce As String = "COALESCE("

        For Each pc As DependantClass In triedParentTableKey.DependantClasses
            ' Dependent class names containing a dot are skipped. The others are numbered 1, 2 and
            ' so on as aliases [<field>1], [<field>2].
            If pc.Name.Contains(".") Then

            Else
                If cntParentClasses > 0 Then
                    strSqlCoalesce += ","
                End If

                cntParentClasses += 1
                strSqlCoalesce += " [" + classField.Name & cntParentClasses & "].[GUID] "
                stbExtraJoins.Append("LEFT JOIN [" + pc.Name + "] AS [" + classField.Name & cntParentClasses & "] ON [" + classField.Name & cntParentClasses & "].ID = [")
                stbExtraJoins.Append(syncConfig.SyncConfigClassAttributes.Name + "].[" + classField.Name + "]")
                stbExtraJoins.AppendLine(" AND [" + classField.Name + "RefTable].Description = '" + pc.Name + "'")

            End If
        Next
        ' With a single table, the same GUID is repeated so that COALESCE receives two arguments.
        ' Example: field RefID with tables A and B gives COALESCE( [RefID1].[GUID] ,
        ' [RefID2].[GUID] ) AS RefIDGUID, while A alone gives COALESCE( [RefID1].[GUID] ,
        ' [RefID1].[GUID] ).
        If cntParentClasses = 1 Then
            strSqlCoalesce += ", [" + classField.Name & 1 & "].[GUID] "
        End If
        ' Both items end with a comma because the caller places them in the middle of the select
        ' list.
        strSqlCoalesce += ") AS " + classField.Name + "GUID,"
        strSqlCoalesce += " [" + classField.Name + "RefTable].Description AS " + classField.Name + "Table,"
        Return strSqlCoalesce

    End Function


    ''' <summary>
    ''' Produces a T-SQL batch that updates the row with the incoming GUID when it exists and
    ''' inserts it otherwise. The update only touches a stored row whose UpdateDateTimeOffset is
    ''' earlier than the incoming one, so an older or equal incoming version leaves the row as it is
    ''' while the batch still succeeds. Example: a stored 10:05 with an incoming 10:00 changes
    ''' nothing, and an incoming 10:10 overwrites.
    ''' </summary>
    Public Function GetSQL_Update(ByVal typConnection As clsConnectionVars, ByVal row As DataRow, ByVal syncConfig As cls_SyncConfig) As String
        Dim sbSyncSQL As New System.Text.StringBuilder
        Dim ParentTable As String = String.Empty
        Try
            sbSyncSQL.AppendLine("IF EXISTS (SELECT [GUID] FROM ")
            sbSyncSQL.AppendLine("[" + syncConfig.TableName + "]")
            sbSyncSQL.AppendLine(" WHERE GUID = " + typConnection.dbcConnector.Str2SQL(row("GUID").ToString) + ")")
            sbSyncSQL.AppendLine("BEGIN ")
            sbSyncSQL.AppendLine("UPDATE")
            sbSyncSQL.AppendLine("[" + syncConfig.TableName + "]")
            sbSyncSQL.AppendLine("SET")
            Dim updateSQL As String = GetUpdateSQL(typConnection, row, syncConfig)
            sbSyncSQL.Append(updateSQL)
            sbSyncSQL.AppendLine(" WHERE ")
            sbSyncSQL.AppendLine(" GUID = " & typConnection.dbcConnector.Str2SQL(row("GUID").ToString))
            sbSyncSQL.AppendLine("AND UpdateDateTimeOffset < " & QuoteSQLText(row("UpdateDateTimeOffset")))
            sbSyncSQL.AppendLine("END ")
            ' GetInsertSQL's text opens with BEGIN, and the END appended after it closes the ELSE
            ' block.
            sbSyncSQL.AppendLine("ELSE ")

            Dim InsertSQL As String = GetInsertSQL(typConnection, row, syncConfig)

            sbSyncSQL.Append(InsertSQL)
            sbSyncSQL.AppendLine("END")
            Return sbSyncSQL.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Builds the INSERT with two parallel builders, one for the column list and one for VALUES,
    ''' and each synced field adds one entry to both.
    ''' </summary>
    Private Function GetInsertSQL(ByVal typConnection As clsConnectionVars, ByVal row As DataRow, ByVal syncConfig As cls_SyncConfig) As String
        Dim sbSyncSQL As New System.Text.StringBuilder
        Dim sbSyncSQLColumns As New System.Text.StringBuilder
        Dim sbSyncSQLValues As New System.Text.StringBuilder
        Try
            sbSyncSQL.AppendLine("BEGIN ")
            sbSyncSQL.AppendLine("INSERT INTO " + "[" + syncConfig.TableName + "]")
            sbSyncSQLColumns.AppendLine("(")
            sbSyncSQLValues.AppendLine("VALUES (")

            For Each methodField As ClassField In syncConfig.SyncConfigClassFields
                Dim strFieldName As String = methodField.Name
                If methodField.FieldAttributes.DBFieldName <> String.Empty Then
                    strFieldName = methodField.FieldAttributes.DBFieldName
                End If

                Dim fieldAtt As Field = methodField.FieldAttributes

                If Not fieldAtt Is Nothing AndAlso fieldAtt.Sync Then
                    sbSyncSQLColumns.Append("[" + strFieldName + "],")

                    If row(strFieldName) Is DBNull.Value Then
                        sbSyncSQLValues.Append("NULL,")
                    Else
                        Dim v As String = String.Empty
                        Dim v2 As String = String.Empty 'value 2 is an String reference for a GUID lookup

                        ''This Case is all Numbers.. it does not lookup via GUID
                        If fieldAtt.GUIDLookup = False And fieldAtt.LookUpFieldName = "" Then

                            v = row(strFieldName).ToString
                            v2 = GetValue(typConnection, methodField, v, row, syncConfig)
                            If fieldAtt.DBFieldDataType = String.Empty Then
                                sbSyncSQLValues.AppendLine(v2 + ",")
                            Else
                                sbSyncSQLValues.AppendLine("CAST(" + v2 + " AS " + fieldAtt.DBFieldDataType + "),")
                            End If
                        Else
                            'This Case will have a GUID lookup.. this needs to either get the GUID as the base object or 
                            'We Know that the current field has a lookup field so pass the current field into the second parameter.
                            v = GetGUID(typConnection, fieldAtt, row, methodField, strFieldName)
                            ' An empty GUID, such as one read from a NULL GUID column, stores 0 as
                            ' the link.
                            If v = "" Then 'the return value is empty 
                                sbSyncSQLValues.AppendLine(" 0,")
                            Else
                                ' Two-part key fields take the target table from the row's
                                ' <Name>Table column, which GetSQL_Get2PartKeyGUID supplied on the
                                ' sending side, bracketed by QuoteSQLName. With IgnoreValidation
                                ' an unknown GUID stores 0 through ISNULL; without it the subquery
                                ' yields NULL.
                                If fieldAtt.LookUpFieldName <> "" Then 'field has a lookup field
                                    'this needs to do a lookup against the reference table
                                    If fieldAtt.IgnoreValidation Then
                                        sbSyncSQLValues.AppendLine(("ISNULL( ( SELECT ID FROM " & QuoteSQLName(row.Item(methodField.Name + "Table")) & " WHERE GUID = '" & v & "'),0),"))
                                    Else
                                        sbSyncSQLValues.AppendLine(("( SELECT ID FROM " & QuoteSQLName(row.Item(methodField.Name + "Table")) & " WHERE GUID = '" & v & "'),"))
                                    End If

                                Else 'single field look up no reference table

                                    ' Single-table lookups resolve the GUID against
                                    ' GUIDLookupTable, with the same ISNULL choice.
                                    If fieldAtt.IgnoreValidation Then
                                        sbSyncSQLValues.AppendLine(("ISNULL( ( SELECT ID FROM [" + fieldAtt.GUIDLookupTable + "] WHERE GUID = '" + v + "'),0),"))
                                    Else
                                        sbSyncSQLValues.AppendLine(" ( SELECT ID FROM [" + fieldAtt.GUIDLookupTable + "] WHERE GUID = '" + v + "'),")
                                    End If

                                End If
                            End If

                        End If
                    End If
                ElseIf fieldAtt.LastSync Then
                    sbSyncSQLValues.AppendLine(" SYSDATETIMEOFFSET(),")
                End If
            Next

            ' UpdateDateTimeOffset closes both lists without a comma and keeps the sending side's
            ' timestamp, which the update branch compares against on later syncs.
            sbSyncSQLColumns.AppendLine("UpdateDateTimeOffset")
            sbSyncSQLValues.AppendLine(QuoteSQLText(row("UpdateDateTimeOffset")))
            sbSyncSQL.AppendLine(sbSyncSQLColumns.ToString + ")")
            sbSyncSQL.AppendLine(sbSyncSQLValues.ToString + ")")

            Return sbSyncSQL.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SET list for GetSQL_Update with the same value rules as GetInsertSQL. SyncKey
    ''' fields are left out, so the matching key is not rewritten. LastSync fields that are synced
    ''' get the server's SYSDATETIMEOFFSET() instead of the incoming value.
    ''' </summary>
    Private Function GetUpdateSQL(ByVal typConnection As clsConnectionVars, ByVal row As DataRow, ByVal syncConfig As cls_SyncConfig) As String
        Dim stbSQL As New StringBuilder
        Try

            For Each classMethodAttr As ClassField In syncConfig.SyncConfigClassFields
                Dim strFieldName As String = classMethodAttr.Name

                If classMethodAttr.FieldAttributes.DBFieldName <> String.Empty Then
                    strFieldName = classMethodAttr.FieldAttributes.DBFieldName
                End If

                Dim fieldAtt As Field = classMethodAttr.FieldAttributes

                If (Not fieldAtt Is Nothing AndAlso fieldAtt.Sync = True) And fieldAtt.SyncKey = False And fieldAtt.LastSync = False Then
                    If row(strFieldName) Is DBNull.Value Then
                        stbSQL.Append("[" + classMethodAttr.Name + "]" + " = NULL,")
                    Else

                        Dim v As String = String.Empty
                        Dim v2 As String = String.Empty 'value 2 is an String reference for a GUID lookup

                        ''This Case is all Numbers.. it does not lookup via GUID
                        If fieldAtt.GUIDLookup = False And fieldAtt.LookUpFieldName = "" Then

                            v = row(strFieldName)
                            v2 = GetValue(typConnection, classMethodAttr, v, row, syncConfig)
                            If fieldAtt.DBFieldDataType = String.Empty Then
                                stbSQL.AppendLine("[" + strFieldName + "] = " + v2 + ",")
                            Else
                                stbSQL.AppendLine("[" + strFieldName + "] = CAST(" + v2 + " AS " + fieldAtt.DBFieldDataType + "),")
                            End If
                        Else
                            'This Case will have a GUID lookup.. this needs to either get the GUID as the base object or 
                            'We Know that the current field has a lookup field so pass the current field into the second parameter.
                            v = GetGUID(typConnection, fieldAtt, row, classMethodAttr, strFieldName)
                            If v = "" Then 'the return value is empty 
                                stbSQL.AppendLine("[" + strFieldName + "] = 0 ,")
                            Else
                                If fieldAtt.LookUpFieldName <> "" Then 'field has a lookup field
                                    'this needs to do a lookup against the reference table
                                    If fieldAtt.IgnoreValidation Then
                                        stbSQL.AppendLine(("[" + strFieldName + "] = ISNULL(( SELECT ID FROM " & QuoteSQLName(row.Item(classMethodAttr.Name + "Table")) & " WHERE GUID = '" & v & "'),0),"))
                                    Else
                                        stbSQL.AppendLine(("[" + strFieldName + "] = ( SELECT ID FROM " & QuoteSQLName(row.Item(classMethodAttr.Name + "Table")) & " WHERE GUID = '" & v & "'),"))
                                    End If
                                Else 'single field look up no reference table

                                    If fieldAtt.IgnoreValidation Then
                                        stbSQL.AppendLine(("[" + strFieldName + "] = ISNULL(( SELECT ID FROM [" + fieldAtt.GUIDLookupTable + "] WHERE GUID = '" + v + "'),0),"))
                                    Else
                                        stbSQL.AppendLine("[" + strFieldName + "] = ( SELECT ID FROM [" + fieldAtt.GUIDLookupTable + "] WHERE GUID = '" + v + "'),")
                                    End If

                                End If
                            End If

                        End If

                    End If

                ElseIf fieldAtt.LastSync = True And fieldAtt.Sync Then
                    stbSQL.AppendLine("[" + strFieldName + "] = SYSDATETIMEOFFSET(),")
                End If
            Next

            ' This last assignment has no comma and closes the SET list. It copies the incoming
            ' timestamp, so a repeat of the same row fails the earlier-than test in the WHERE
            ' clause and changes nothing.
            stbSQL.AppendLine("UpdateDateTimeOffset = " & QuoteSQLText(row("UpdateDateTimeOffset")))

            Return stbSQL.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the GUID companion column that the sending query added for this field: &lt;property
    ''' name&gt;GUID for two-part keys, otherwise &lt;column name&gt;GUID for both PARAM and other
    ''' lookup tables. A DBNull value's ToString is an empty string, which callers turn into 0.
    ''' Single quotes are doubled because the result goes inside a quoted literal.
    ''' </summary>
    Private Function GetGUID(ByVal typConnection As clsConnectionVars, ByVal fieldAtt As Field, ByVal row As DataRow, ByVal classField As cls_Sync.ClassField, ByVal fieldName As String) As String
        Dim v2 As String = ""
        Try


            If fieldAtt.LookUpFieldName <> "" Then 'field has a lookup field
                v2 = row(classField.Name & "GUID").ToString

            Else
                If fieldAtt.GUIDLookupTable.ToUpper.StartsWith("PARAM") Then
                    v2 = row(fieldName.Trim + "GUID").ToString

                Else
                    v2 = row(fieldName.Trim + "GUID").ToString 'single field look up no reference table
                End If

            End If

            Return v2.Replace("'", "''")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Turns a field's text value into a SQL literal chosen by the field's CLR type, for use by the
    ''' INSERT and UPDATE builders.
    ''' </summary>
    Private Function GetValue(ByVal typConnection As clsConnectionVars, ByVal classField As cls_Sync.ClassField, ByVal dbValue As String, ByVal row As DataRow, syncconfig As cls_SyncConfig) As String
        Dim output As String = ""
        Try
            Dim TypeOfField As Type = classField.FieldType
            Select Case TypeOfField
                ' Numbers and Booleans are used as their text, with no quoting.
                Case GetType(Int64), GetType(Int32), GetType(Double), GetType(Boolean), GetType(Decimal)
                    output = dbValue
                Case GetType(String), GetType(Guid), GetType(YesNoType)
                    ' A VARBINARY(MAX) column arrives as base64 text, read from the row by
                    ' property name, and is written as a hex literal; for example, bytes 1 and 255
                    ' become 0x01FF.
                    If classField.FieldAttributes.DBFieldDataType = "VARBINARY(MAX)" Then
                        Dim bytes() As Byte = Convert.FromBase64String(CStr(row(classField.Name)))

                        Dim memStream As New IO.MemoryStream(bytes)
                        Dim sqlBytes As New Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary(bytes)
                        output = "0x" + sqlBytes.ToString()
                    Else
                        output = typConnection.dbcConnector.Str2SQL(dbValue)
                    End If

                ' Parses with the current culture first and the invariant culture second, then
                ' formats the Date through Date2SQL.
                Case GetType(DateTime), GetType(Nullable(Of DateTime)), GetType(System.DateTimeOffset)
                    Dim dte As Date
                    If Not Date.TryParse(dbValue, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dte) Then
                        If Not Date.TryParse(dbValue, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dte) Then
                            Stop
                        End If
                    End If
                    output = typConnection.dbcConnector.Date2SQL(dte)

                Case GetType(System.Drawing.Image)
                    Dim bytes() As Byte = Convert.FromBase64String(CStr(row(classField.Name)))

                    Dim memStream As New IO.MemoryStream(bytes)
                    Dim sqlBytes As New Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary(bytes)
                    output = "0x" + sqlBytes.ToString()
                ' Enum types become their numeric value through Val. Any other type is logged to
                ' the console and yields an empty string.
                Case Else
                    If classField.FieldType.BaseType Is GetType(System.Enum) Then
                        output = Val(dbValue)
                    Else
                        System.Console.WriteLine(classField.Name + " type undefined")
                    End If
            End Select

            Return output
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Brackets an identifier and doubles any ], so a name like a]b becomes [a]]b].
    ''' </summary>
    Private Shared Function QuoteSQLName(ByVal name As Object) As String
        Return "[" & name.ToString.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Quotes a value as a string literal and doubles single quotes, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Shared Function QuoteSQLText(ByVal value As Object) As String
        Return "'" & value.ToString.Replace("'", "''") & "'"
    End Function

#End Region

    ''' <summary>
    ''' Applies every row of the first table in dsData and returns one SyncResult per row, holding
    ''' its GUID, SQL and outcome, so the caller can tell which rows failed. A failure inside the
    ''' per-row Try is recorded and the loop goes on. Parsing the GUID and building the SQL sit
    ''' outside that Try, so an exception there ends the whole call through the outer handler.
    ''' </summary>
    Public Function SyncUpdate(ByVal typConnection As clsConnectionVars, ByVal dsData As DataSet, ByVal syncConfig As cls_SyncConfig) As List(Of cls_Sync.SyncResult) Implements cls_SyncConfig.ISyncConfigMethod.SyncUpdate
        Try
            Dim syncResultList As New List(Of SyncResult)

            For Each row As DataRow In dsData.Tables(0).Rows
                Dim syncResult As New SyncResult
                syncResult.GUID = New Guid(row("GUID").ToString)
                Dim sql As String = GetSQL_Update(typConnection, row, syncConfig)
                Try
                    syncResult.SQL = sql
                    ' Clearing the error first means any exception present after ExecSQL belongs
                    ' to this row. Such an exception marks the row failed even if ExecSQL returned
                    ' True.
                    typConnection.dbcConnector.ClearErrorException()
                    syncResult.IsSuccessful = typConnection.dbcConnector.ExecSQL(sql)
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.dbcConnector.GetErrorException.Data("ExtraInfo") &= "Table being synced was: " & syncConfig.FullClassName + ", for warehouse: " + syncConfig.WarehouseCode + " in database: " + typConnection.dbcConnector.DatabaseName
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        syncResult.IsSuccessful = False
                        syncResult.Message = typConnection.dbcConnector.GetErrorException.ToString
                    End If

                Catch ex As Exception
                    syncResult.IsSuccessful = False
                    syncResult.Message = ex.ToString
                End Try
                syncResultList.Add(syncResult)
            Next

            Return syncResultList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the table's column names from SYS.COLUMNS and reports every SyncColumns entry missing
    ''' from them, compared case-insensitively, one per message line. A blank TableName fails
    ''' without querying. A table that does not exist returns no columns, so every sync column is
    ''' reported. Example: SyncColumns ID, GUID and Name against a table with id and guid reports
    ''' only Name.
    ''' </summary>
    Public Function CheckSQLColumnsExists(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig) As cls_Sync.SyncResult
        Try
            Dim syncResult As New SyncResult
            Dim sbSQL As New StringBuilder
            syncResult.IsSuccessful = True
            If syncConfig.TableName = String.Empty Then
                syncResult.Message = syncConfig.AssemblyName + " : " + "Table Name is blank, therefore column names cannot be verified"
                syncResult.IsSuccessful = False
                Return syncResult
            End If
            sbSQL.AppendLine("SELECT")
            sbSQL.AppendLine("NAME")
            sbSQL.AppendLine("FROM")
            sbSQL.AppendLine("SYS.COLUMNS")
            sbSQL.AppendLine("WHERE")
            sbSQL.AppendLine("OBJECT_ID = OBJECT_ID('" + syncConfig.TableName + "')")
            Dim strSQL As String = sbSQL.ToString

            Dim listAllColumns As List(Of String) = typConnection.dbcConnector.GetDataTable(strSQL).AsEnumerable.Select(Function(row) row.Field(Of String)("Name")).ToList

            'Check list of columns returned from database, with a list of Sync Columns - to make sure the difference is 0
            'This is to ensure that there are no missing columns in the database
            'If there are missing columns, we will not send the table into synchronisation
            Dim lstMissingColumns As List(Of String) = syncConfig.SyncColumns.Except(listAllColumns, StringComparer.OrdinalIgnoreCase).ToList()
            If lstMissingColumns.Count > 0 Then
                For Each cName As String In lstMissingColumns
                    syncResult.Message += "DB table : " + syncConfig.TableName + " does not have a column named : " + cName + vbNewLine
                Next
                syncResult.IsSuccessful = False
            End If

            Return syncResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Each Update sub writes one watermark from syncConfig into the SyncConfig row whose ClassName
    ''' is the full class name.
    ''' </summary>
    Public Sub UpdateLastGetSyncGUID(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig)
        Try
            Dim strSQL As String = "UPDATE SyncConfig SET LastGetSyncGUID = '" + syncConfig.LastGetSyncGUID.ToString() + "' WHERE ClassName = '" + syncConfig.FullClassName + "'"
            typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateSyncRequestDateTime(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig)
        Try
            ' Writes the request time to SyncConfig by full class name and to SyncLogStatus by the
            ' short ClassName, as two statements in one batch.
            Dim strSQL As String = "UPDATE SyncConfig SET SyncRequestDateTime = '" + syncConfig.SyncRequestDateTime.ToString(formatDateTimeOffset) + "' WHERE ClassName = '" + syncConfig.FullClassName + "'"
            strSQL += vbCrLf + "UPDATE SyncLogStatus SET SyncRequestDateTime = '" + syncConfig.SyncRequestDateTime.ToString(formatDateTimeOffset) + "' WHERE ClassName = '" + syncConfig.ClassName + "'"

            typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateLastGetSyncDateTime(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig)
        Try
            Dim strSQL As String = "UPDATE SyncConfig SET LastGetSyncDateTime = '" + syncConfig.LastGetSyncDateTime.ToString(formatDateTimeOffset) + "' WHERE ClassName = '" + syncConfig.FullClassName + "'"
            typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateLastPostSyncGUID(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig)
        Try
            Dim strSQL As String = "UPDATE SyncConfig SET LastPostSyncGUID = '" + syncConfig.LastPostSyncGUID.ToString() + "' WHERE ClassName = '" + syncConfig.FullClassName + "'"
            typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateLastPostSyncDateTime(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig)
        Try
            Dim strSQL As String = "UPDATE SyncConfig SET LastPostSyncDateTime = '" + syncConfig.LastPostSyncDateTime.ToString(formatDateTimeOffset) + "' WHERE ClassName = '" + syncConfig.FullClassName + "'"
            typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the schema version from the Param row with Param SYS_PREFERENCES and Code
    ''' CurrentVersion; no row or an error yields 0.
    ''' </summary>
    Public Function GetDBVersion(ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim serverDBVersion As Decimal = 0
            Dim strSQL As String = "SELECT NumField1 FROM Param WHERE Param = 'SYS_PREFERENCES' AND Code = 'CurrentVersion'"
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = False Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        serverDBVersion = CType(ds.Tables(0).Rows(0).Item("NumField1"), Decimal)
                    End If
                End If
            End If
            Return serverDBVersion

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns True unless the versions match exactly: server 2.5 with client 2.4 gives True, and
    ''' both at 2.5 gives False.
    ''' </summary>
    Public Function IsDBVersionInValid(ByVal serverVersion As Decimal, ByVal clientVersion As Decimal) As Boolean
        Dim strResult As Boolean = True
        Try
            If serverVersion = clientVersion Then
                strResult = False
            End If

        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strResult
    End Function

#Region "Param Sync"
    ''' <summary>
    ''' Returns every Param row whose Param code is the class name, without chunking, filters or
    ''' column checks.
    ''' </summary>
    Public Function GetParamData(ByVal typConnection As clsConnectionVars, ByVal syncConfig As cls_SyncConfig) As cls_Sync.SyncResult
        Try
            Dim syncResult As New SyncResult
            Dim sqlData As String = "SELECT * FROM Param WHERE Param = '" + syncConfig.ClassName + "'"
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sqlData)
            syncResult.Data = dsData
            syncResult.IsSuccessful = True

            Return syncResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Packs two tables for the other side: all ParamDescHeader rows, and the ParamForeignKeys
    ''' table for every param name. The second is added as a Copy because a DataTable can belong to
    ''' only one DataSet.
    ''' </summary>
    Public Function GetParamReferenceData(ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim dsReferenceParams As New DataSet
            Dim strSql As String = "SELECT * FROM ParamDescHeader ORDER BY ParamName ASC"
            Dim dtMain As DataTable = typConnection.dbcConnector.GetDataTable(strSql)
            If dtMain Is Nothing = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            dtMain.TableName = "ParamDescHeader"
            dsReferenceParams.Tables.Add(dtMain)

            Dim dtParams As DataTable = GetReferenceParams(typConnection)

            dsReferenceParams.Tables.Add(dtParams.Copy())

            Return dsReferenceParams
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Param-table counterpart of GetSelectDataset: Param rows share one table, told apart by the
    ''' Param column, and their NumField columns may hold IDs of rows in other tables. The reference
    ''' rows for this param name decide which NumField columns get a GUID companion and a join, and
    ''' the other sync columns are selected as they are. The same chunk, watermark and LastSyncGUID
    ''' rules apply.
    ''' </summary>
    Public Function GetParamSyncSQL(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal lastSyncDateTime As DateTimeOffset, Optional dteProcessStartTime As DateTimeOffset = Nothing) As cls_Sync.SyncResult
        Try
            Dim strSQL As String = String.Empty

            Dim syncResult As New SyncResult
            syncResult = CheckSQLColumnsExists(typConnection, syncConfig)
            If syncResult.IsSuccessful = False Then
                Return syncResult
            End If

            Dim strParamName As String = syncConfig.ClassName

            Dim dtParams As DataTable = GetReferenceParams(typConnection, strParamName)
            Dim strSelectNumFieldColumnNames As String = GetSQLSelectNumFieldColumnNames(typConnection, dtParams, syncConfig)
            Dim strSelectTableJoins As String = GetSQLSelectTableJoins(dtParams)

            Dim sbSelectSQL As New StringBuilder

            sbSelectSQL.AppendLine("SELECT")
            If chunkSize > 0 Then
                sbSelectSQL.AppendLine("TOP (" + chunkSize.ToString + ")")
            End If

            sbSelectSQL.AppendLine(strSelectNumFieldColumnNames)
            ' Columns not starting with NumField, compared case-insensitively, are copied as
            ' p.<name>, each with a trailing comma.
            Dim l = syncConfig.SyncColumns.Where(Function(c) c.StartsWith("NumField".ToUpper, StringComparison.OrdinalIgnoreCase) = False).ToList
            For Each s In l
                sbSelectSQL.AppendLine("p." + s + ",")
            Next

            If dteProcessStartTime.Year > 1 Then
                sbSelectSQL.AppendLine("CAST('" & dteProcessStartTime.ToString(formatDateTimeOffset) & "' AS DateTimeOffset) AS ProcessStartTime,")
            End If

            ' Removes the character just before the final line break, which is the trailing comma
            ' of the last select item; for example, 'p.Code,' followed by a line break becomes
            ' 'p.Code' followed by a line break.
            sbSelectSQL.Remove(sbSelectSQL.Length - Environment.NewLine.Length - 1, 1)
            sbSelectSQL.AppendLine("FROM Param As p")
            sbSelectSQL.Append(strSelectTableJoins)
            sbSelectSQL.AppendLine("WHERE p.Param = '" + strParamName + "'")
            ' Uses the same resume rule as GetSelectDataset: only IDs after the row of the last
            ' GUID, looked up across the whole Param table.
            If Not lastSyncGUID = Nothing Then
                sbSelectSQL.AppendLine("AND p.ID > (SELECT ID FROM Param WHERE GUID = '" + lastSyncGUID.ToString + "')")
            End If

            If Not lastSyncDateTime = Nothing Then
                sbSelectSQL.AppendFormat(" AND p.UpdateDateTimeOffset >= DATEADD(s,1,CONVERT(datetimeoffset,'{0}')) ", lastSyncDateTime.ToString(formatDateTimeOffset))

            End If
            sbSelectSQL.AppendLine("ORDER BY p.ID ASC")
            ' Drops the final line break so the statement ends at the ORDER BY.
            sbSelectSQL.Remove(sbSelectSQL.Length - Environment.NewLine.Length, Environment.NewLine.Length)

            strSQL = sbSelectSQL.ToString

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim lastgetsyncguid As Guid = Guid.Empty
            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                ' LastSyncGUID is set only for a full chunk, as in GetSelectDataset.
                If dt.Rows.Count > 0 And dt.Rows.Count = chunkSize Then
                    lastgetsyncguid = CType(dt.Rows(dt.Rows.Count - 1)("GUID"), Guid)
                End If
                For Each r As DataRow In dt.Rows
                    syncResult.SyncResultGUIDs.Add(Guid.Parse(r("GUID").ToString))
                Next
            End If

            syncResult.Data = ds
            syncResult.LastSyncGUID = lastgetsyncguid
            syncResult.IsSuccessful = True

            Return syncResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Identifies 
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns>DataTable containing TableName, ColumnName, TableRefID</returns>
    ''' <remarks></remarks>
    Private Function GetReferenceParams(typConnection As clsConnectionVars) As DataTable
        Try
            ' Passing Nothing makes the query match every ParamName.
            GetReferenceParams = GetReferenceParams(typConnection, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Lists the fields of param definitions whose NumField value refers elsewhere. The first half
    ''' covers references to non-Param tables, taking the table name from the referenced Param row's
    ''' Description and the column from its TextField2. The second half covers references to other
    ''' param definitions, whose name becomes TableName with a NULL ColumnName. FieldCounter gives
    ''' the NumField index that each row describes.
    ''' </summary>
    Public Function GetReferenceParams(typConnection As clsConnectionVars, paramName As String) As DataTable
        Try
            Dim sbSql As New StringBuilder
            ' A name is wrapped in single quotes with inner quotes doubled. Nothing becomes NULL,
            ' so COALESCE(NULL, ph.ParamName) compares each header with itself and keeps them all.
            If Not paramName Is Nothing Then
                paramName = "'" & paramName.Replace("'", "''") & "'"
            Else
                paramName = "NULL"
            End If
            sbSql.AppendLine("SELECT")
            sbSql.AppendLine("ph.ID,")
            sbSql.AppendLine("ph.ParamName,")
            sbSql.AppendLine("ph.Description,")
            sbSql.AppendLine("pf.FieldType,")
            sbSql.AppendLine("pf.FieldCounter,")
            sbSql.AppendLine("pf.RefParamID,")
            sbSql.AppendLine("pf.RefNonParamID,")
            sbSql.AppendLine("rt.Description As TableName,")
            sbSql.AppendLine("rt.TextField2 AS ColumnName")
            sbSql.AppendLine("FROM ParamDescHeader As ph")
            sbSql.AppendLine("INNER JOIN ParamDescField AS pf")
            sbSql.AppendLine("ON ph.ID = pf.ParamDescHeaderID")
            sbSql.AppendLine("INNER JOIN Param AS rt")
            sbSql.AppendLine("ON pf.RefNonParamID = rt.ID")
            sbSql.AppendLine("WHERE ph.ParamName = COALESCE(" & paramName & ", ph.ParamName)")
            sbSql.AppendLine("AND pf.RefNonParamID > 0")
            sbSql.AppendLine("UNION ALL")
            sbSql.AppendLine("SELECT")
            sbSql.AppendLine("ph.ID,")
            sbSql.AppendLine("ph.ParamName,")
            sbSql.AppendLine("ph.Description,")
            sbSql.AppendLine("pf.FieldType,")
            sbSql.AppendLine("pf.FieldCounter,")
            sbSql.AppendLine("pf.RefParamID,")
            sbSql.AppendLine("pf.RefNonParamID,")
            sbSql.AppendLine("pdh.ParamName As TableName,")
            sbSql.AppendLine("NULL AS ColumnName")
            sbSql.AppendLine("FROM ParamDescHeader As ph")
            sbSql.AppendLine("INNER JOIN ParamDescField AS pf")
            sbSql.AppendLine("ON ph.ID = pf.ParamDescHeaderID")
            sbSql.AppendLine("INNER JOIN ParamDescHeader AS pdh")
            sbSql.AppendLine("ON pf.RefParamID = pdh.ID")
            sbSql.AppendLine("WHERE ph.ParamName = COALESCE(" & paramName & ", ph.ParamName)")
            sbSql.AppendLine("AND pf.RefParamID > 0")
            sbSql.AppendLine("ORDER BY ParamName")
            Dim strSQL As String = sbSql.ToString

            Dim dtParamsRefdByOtherTables As DataTable = typConnection.dbcConnector.GetDataTable(strSQL)

            If dtParamsRefdByOtherTables Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            ' The table is named ParamForeignKeys so it keeps that name inside the dataset built
            ' by GetParamReferenceData.
            dtParamsRefdByOtherTables.TableName = "ParamForeignKeys"

            GetReferenceParams = dtParamsRefdByOtherTables

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Emits one p.NumField&lt;i&gt; item for each i from 1 to the number of NumField sync columns,
    ''' plus NumField&lt;i&gt;GUID from alias p&lt;i&gt; when a reference row has FieldCounter i. It
    ''' assumes the NumField columns are numbered 1 to n without gaps. Example: NumField1 to
    ''' NumField3 with a reference row for counter 2 gives p.NumField1, p.NumField2, CAST(p2.GUID AS
    ''' VARCHAR(100)) AS NumField2GUID and p.NumField3. Only the final line break is trimmed; the
    ''' last comma stays for the items that follow.
    ''' </summary>
    Private Function GetSQLSelectNumFieldColumnNames(ByVal typConnection As clsConnectionVars, ByVal params As DataTable, ByVal syncConfig As cls_SyncConfig) As String
        Try
            Dim sbPartKeys As New StringBuilder
            Dim numFieldTotalUsed As Integer = syncConfig.SyncColumns.Where(Function(c) c.StartsWith("NumField".ToUpper, StringComparison.OrdinalIgnoreCase)).ToList.Count
            For i As Integer = 1 To numFieldTotalUsed
                Dim rowParamDataTable As DataRow = params.AsEnumerable.Where(Function(p) CType(p("FieldCounter"), Integer) = i).FirstOrDefault
                If Not rowParamDataTable Is Nothing Then

                    sbPartKeys.AppendLine("p.NumField" + i.ToString + ",")
                    sbPartKeys.AppendLine("CAST(p" + i.ToString + ".GUID AS VARCHAR(100)) AS NumField" + i.ToString + "GUID,")
                Else
                    sbPartKeys.AppendLine("p.NumField" + i.ToString + ",")
                End If
            Next

            Return sbPartKeys.ToString.TrimEnd(ControlChars.CrLf)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds one LEFT JOIN per reference row, aliased p&lt;FieldCounter&gt; to match the GUID items
    ''' of GetSQLSelectNumFieldColumnNames. Rows with RefNonParamId above 0 join the named table,
    ''' and the others join PARAM. Example: counter 2, table Depot and RefNonParamId 7 give LEFT
    ''' JOIN [Depot] AS p2 ON p.NumField2 = p2.ID.
    ''' </summary>
    Private Function GetSQLSelectTableJoins(ByVal dtParams As DataTable) As String
        Try
            Dim strReturn As String = String.Empty
            For Each row As DataRow In dtParams.Rows
                Dim fieldCount As Integer = row.Item("FieldCounter")
                Dim tablename As String = row.Item("Tablename").ToString
                If CType(row("RefNonParamId"), Long) > 0 Then
                    strReturn += "LEFT JOIN [" + tablename + "] AS p" + fieldCount.ToString + " ON p.NumField" + fieldCount.ToString + " = p" + fieldCount.ToString + ".ID" + " " + vbCrLf
                Else
                    tablename = "PARAM"
                    strReturn += "LEFT JOIN [" + tablename + "] AS p" + fieldCount.ToString + " ON p.NumField" + fieldCount.ToString + " = p" + fieldCount.ToString + ".ID" + " " + vbCrLf
                End If
            Next
            Return strReturn
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

#End Region

End Class
