''' <summary>
''' Keeps parameter tables in memory, per database and parameter name, and answers lookups against
''' them. Every table lookup goes through GetCachedParameters, which loads a table through the
''' connection's parameter manager and reloads it once the copy is more than 30 minutes old. The
''' public methods wrap that shared table in a new DataView, join their search condition to "Param =
''' &lt;name&gt;" in a RowFilter, and read the first matching row or copy the matches out. Names of
''' Param and ParamDescHeader rows by ID are held in two separate dictionaries that Reset does not
''' touch. Errors go to the connection's handler: the two GetValue overloads and
''' GetNumericValueByRowFilter then rethrow, while the other methods return a default value.
''' </summary>
Public Class clsParamVar

    ''' <summary>
    ''' One cache entry: the loaded table plus the database and parameter it came from, and the time
    ''' it was loaded, which GetCachedParameters compares against a 30 minute window.
    ''' </summary>
    Private Class cls_CachedParameters
        Public tblParams As DataTable
        Public sDbName As String
        Public sParamName As String
        Public LastUpdateCheck As DateTime
    End Class

    ''' <summary>
    ''' Code of the Sundry row of the PURCHASE_ORDER_TYPE parameter.
    ''' </summary>
    Public Const cSundry As String = "SUNDRY"

    ''' <summary>
    ''' The NumField1 of a DEF_DISPLAY_IN_TREE row: how a product shows in a tree (as clsFormula
    ''' reads it, 0 code, 1 description, 2 both).
    ''' </summary>
    Public Enum Products
        Code = 0
        Description = 1
        CodeAndDescription = 2
    End Enum

    ''' <summary>
    ''' Loaded tables keyed "database:parameter", so two databases on one process never share rows;
    ''' shared by all threads, hence the concurrent dictionary.
    ''' </summary>
    Private Shared _dicCachedParams As New Concurrent.ConcurrentDictionary(Of String, cls_CachedParameters)
    ''' <summary>
    ''' ParamDescHeader names keyed "database:ID"; entries stay until the process ends because no
    ''' shown code removes a found name.
    ''' </summary>
    Private Shared _dicParamDescNames As New Concurrent.ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Param names keyed "database:ID", with the same lifetime as the description-name cache.
    ''' </summary>
    Private Shared _dicParamNames As New Concurrent.ConcurrentDictionary(Of String, String)


    ''' <summary>
    ''' Builds a fresh cache entry for one parameter. Returns Nothing when anything fails, because
    ''' the Catch only reports, and callers take that as "load failed, do not cache".
    ''' </summary>
    Private Shared Function LoadCachedParameters(ByVal typConnection As clsConnectionVars, ByVal sParamName As String) As cls_CachedParameters
        Try
            Dim dv As New DataView

            ' The manager lives on the connection object and is created lazily, wired to the same
            ' error handler, so later loads on this connection reuse it.
            If typConnection.prmParameters Is Nothing Then
                typConnection.prmParameters = New ManageParameters.clsManageParameters()
                typConnection.prmParameters.CentralHandler = typConnection.chlHandler
            End If
            dv = typConnection.prmParameters.GetParamDataView(sParamName, False, False) 'bforcereload con false ricarica comunque tutto i parametri quindi metto false e uso cache esterna in clsparamvar

            Dim oParams As New cls_CachedParameters
            With oParams
                ' The database name is read by casting the connector to the SQL Server type; any
                ' other connector type raises InvalidCastException here, which is reported and
                ' yields Nothing.
                .sDbName = DirectCast(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName
                .sParamName = sParamName
                .LastUpdateCheck = Date.Now()
                ' The entry keeps the view's underlying table, so every lookup filters its own new
                ' DataView over this one shared table.
                .tblParams = dv.Table
            End With
            Return oParams
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns the cached entry for the connection's database and the parameter, loading it on
    ''' first use and reloading it when stale.
    ''' </summary>
    Private Shared Function GetCachedParameters(ByVal typConnection As clsConnectionVars, ByVal sParamName As String) As cls_CachedParameters
        Try
            Dim sDbName As String = DirectCast(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName
            Dim sCacheKey As String = ""
            sCacheKey = sDbName & ":" & sParamName

            ' GetOrAdd may run the loader more than once when threads race on the same new key,
            ' but only one result is stored.
            Dim oParams As cls_CachedParameters = _dicCachedParams.GetOrAdd(sCacheKey, Function(skey) LoadCachedParameters(typConnection, sParamName))
            ' A failed load is removed at once so the next call tries again instead of keeping
            ' Nothing for good.
            If oParams Is Nothing Then
                _dicCachedParams.TryRemove(sCacheKey, Nothing)
                Return Nothing
            End If

            ' Example: loaded at 10:00 and read at 10:31, the cutoff is 10:01, so the entry is
            ' stale and reloaded; read at 10:20 it is returned as is.
            If oParams.LastUpdateCheck < Now.AddMinutes(-30) Then
                Dim oParamsNew = LoadCachedParameters(typConnection, sParamName)
                ' If the reload fails, the old table is still served and its time is left
                ' unchanged, so every later call retries the reload.
                If oParamsNew Is Nothing Then Return oParams
                ' TryUpdate replaces the entry only if it is still the one read above, so a newer
                ' table stored by another thread is not overwritten; the caller gets its own fresh
                ' table either way.
                _dicCachedParams.TryUpdate(sCacheKey, oParamsNew, oParams)
                Return oParamsNew
            End If

            Return oParams
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads one field through GetValue and treats it as a flag: True only for the exact text "1";
    ''' an empty result, "0", "true" or an error give False.
    ''' </summary>
    Public Shared Function GetFlag(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal eSearchField As ManageParameters.ReturnTypes, ByVal objSearchValue As Object, Optional ByVal eReturnField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID, Optional ByVal bForceReloadParam As Boolean = False) As Boolean
        GetFlag = False
        Try


            Dim sValue As String = ""
            ' Only Active-filtered rows are not required here, so inactive rows count too.
            sValue = GetValue(typConnection, sParamName, eSearchField, objSearchValue, eReturnField, bForceReloadParam, False).ToString()
            If sValue <> "" Then
                Return sValue = "1"
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one field of the first row whose search field equals the value, as text; "" when the
    ''' value is Nothing or no row matches. The row order is that of the cached table, as no sort is
    ''' set.
    ''' </summary>
    Public Shared Function GetValue(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal eSearchField As ManageParameters.ReturnTypes, ByVal objSearchValue As Object, Optional ByVal eReturnField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID, Optional ByVal bForceReloadParam As Boolean = False, Optional ByVal bActiveOnly As Boolean = False) As String
        GetValue = ""
        Try

            If objSearchValue Is Nothing Then Exit Function

            Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim sCondition As String = ""
            Dim Params As DataTable
            Dim dvParams As DataView

            ' If the load failed, the entry is Nothing and this line throws; the Catch below
            ' reports it and rethrows.
            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            ' Example: search field Code, value "SUNDRY" and parameter PURCHASE_ORDER_TYPE give
            ' "Code = " plus the Str2RowFilter form of "SUNDRY", then " AND Param = " plus the
            ' Str2RowFilter form of PURCHASE_ORDER_TYPE.
            sCondition = eSearchField.ToString() & " = "
            Select Case objSearchValue.GetType().Name.ToUpper()
                Case "STRING" : sCondition &= typConnection.dbcConnector.Str2RowFilter(CStr(objSearchValue))
                ' Numbers go in unquoted and in invariant culture, so 12.5D becomes "12.5" even
                ' where the local decimal separator is a comma.
                Case "INT16", "INT32", "INT64", "DECIMAL", "LONG" : sCondition &= Convert.ToString(objSearchValue, Globalization.CultureInfo.InvariantCulture)
                ' Other types, such as dates or booleans, are converted with CStr and then written
                ' out through Str2RowFilter like text.
                Case Else : sCondition &= typConnection.dbcConnector.Str2RowFilter(CStr(objSearchValue))
            End Select

            If bActiveOnly Then
                sCondition &= " AND Active = 1 "
            End If


            sCondition &= " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvParams.RowFilter = sCondition
            If dvParams.Count > 0 Then
                GetValue = dvParams(0)(eReturnField.ToString()).ToString
            End If

            dvParams = Nothing

        Catch ex As Exception
            ' The message carries the search field and value so the failing lookup can be told
            ' apart; the exception is then rethrown to the caller.
            Dim sMessage As String = ex.Message.ToString() & ", SearchValue: " & eSearchField.ToString() & "=" & objSearchValue.ToString() & ", Stack:" & Environment.StackTrace.ToString()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, sMessage, MsgBoxStyle.Critical)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Same lookup with a caller-written RowFilter. " AND Param = ..." is appended without
    ''' brackets, and AND binds tighter than OR, so a filter that uses OR needs its own brackets to
    ''' stay limited to this parameter.
    ''' </summary>
    Public Shared Function GetValue(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal sRowFilter As String, Optional ByVal eReturnField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
        GetValue = ""
        Try

            Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector

            Dim Params As DataTable
            Dim dvParams As DataView

            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            sRowFilter &= " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)
            dvParams.RowFilter = sRowFilter
            If dvParams.Count > 0 Then
                GetValue = dvParams(0)(eReturnField.ToString()).ToString
            End If

            dvParams = Nothing

        Catch ex As Exception
            Dim sMessage As String = ex.Message.ToString() & ", ParamName: " & sParamName.ToString() & ", RowFilter: " & sRowFilter.ToString() & ", Stack:" & Environment.StackTrace.ToString()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, sMessage, MsgBoxStyle.Critical)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Numeric form of GetValue, reading the Value field by default. Returns 0 when the value is
    ''' Nothing, nothing matches, the field is DBNull or any error occurs, as the Catch only
    ''' reports.
    ''' </summary>
    Public Shared Function GetNumericValue(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal eSearchField As ManageParameters.ReturnTypes, ByVal sSearchValue As String, Optional ByVal eReturnField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Value, Optional ByVal bForceReloadParam As Boolean = False, Optional ByVal bActiveOnly As Boolean = False) As Decimal
        Try

            If sSearchValue Is Nothing Then Exit Function

            Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim sCondition As String = ""
            Dim Params As DataTable
            Dim dvParams As DataView

            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            sCondition = eSearchField.ToString() & " = "
            Select Case sSearchValue.GetType().Name.ToUpper()
                Case "STRING" : sCondition &= typConnection.dbcConnector.Str2RowFilter(DirectCast(sSearchValue, String))
                Case "INT16", "INT32", "INT64", "DECIMAL", "LONG" : sCondition &= sSearchValue
                Case Else : sCondition &= typConnection.dbcConnector.Str2RowFilter(sSearchValue)
            End Select

            If bActiveOnly Then
                sCondition &= " AND Active = 1 "
            End If

            sCondition &= " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvParams.RowFilter = sCondition
            If dvParams.Count > 0 Then
                ' CDec fails on DBNull or non-numeric text; the Catch then leaves the default 0.
                GetNumericValue = CDec(dvParams(0)(eReturnField.ToString))
            End If

            dvParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Numeric form of the RowFilter GetValue. It returns 0 when nothing matches, and rethrows
    ''' after reporting, unlike GetNumericValue.
    ''' </summary>
    Public Shared Function GetNumericValueByRowFilter(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal sRowFilter As String, Optional ByVal eReturnField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As Decimal
        GetNumericValueByRowFilter = 0
        Try

            Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector

            Dim Params As DataTable
            Dim dvParams As DataView

            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            sRowFilter &= " AND Param = " & dbc.Str2RowFilter(sParamName)

            dvParams.RowFilter = sRowFilter
            If dvParams.Count > 0 Then
                GetNumericValueByRowFilter = CDec(dvParams(0)(eReturnField.ToString))
            End If

            dvParams = Nothing

        Catch ex As Exception
            Dim sMessage As String = ex.Message.ToString() & ", ParamName: " & sParamName.ToString() & ", RowFilter: " & sRowFilter.ToString() & ", Stack:" & Environment.StackTrace.ToString()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, sMessage, MsgBoxStyle.Critical)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Maps a row ID to the integer held in a field, Value by default. Returns -9999 when no row
    ''' has that ID or on error, so 0 stays a usable enum value.
    ''' </summary>
    Public Shared Function GetEnum(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal lID As Long, Optional ByVal eEnumField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Value, Optional ByVal bForceReloadParam As Boolean = False) As Integer
        GetEnum = -9999
        Try

            Dim Params As DataTable
            Dim dvParams As DataView

            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            dvParams.RowFilter = "ID = " & lID
            If dvParams.Count > 0 Then
                ' Val reads only the leading number, so "12abc" gives 12 and "abc" gives 0. CInt
                ' then rounds halves to even, so "2.5" gives 2.
                GetEnum = CInt(Val(dvParams(0)(eEnumField.ToString).ToString))
            End If

            dvParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reverse of GetEnum: finds the first row of this parameter whose field equals the integer and
    ''' returns its ID, or 0 when none matches or on error.
    ''' </summary>
    Public Shared Function GetID(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal eEnumValue As Integer, Optional ByVal eEnumField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Value, Optional ByVal bForceReloadParam As Boolean = False) As Long
        GetID = 0
        Try
            Dim Params As DataTable
            Dim dvParams As DataView

            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            dvParams.RowFilter = "Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName) & "AND " & eEnumField.ToString() & " = " & eEnumValue
            If dvParams.Count > 0 Then
                GetID = CLng(Val(dvParams(0)("ID").ToString))
            End If

            dvParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads one parameter row as a cls_Param by ID. When the result has ID 0, the cached table for
    ''' this parameter is dropped and the lookup is repeated, so a row added since the last load is
    ''' found before the 30 minute reload.
    ''' </summary>
    Public Shared Function GetClass(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal lParamID As Long, Optional ByVal bForceReloadParam As Boolean = False) As ManageParameters.cls_Param
        GetClass = New ManageParameters.cls_Param
        Try

            GetClass = GetClass(typConnection, sParamName, ManageParameters.ReturnTypes.ID, lParamID, bForceReloadParam)

            If GetClass.ID = 0 Then
                Reset(typConnection, sParamName)

                GetClass = GetClass(typConnection, sParamName, ManageParameters.ReturnTypes.ID, lParamID, bForceReloadParam)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills a cls_Param from the first matching row. When GetDataset finds nothing, it returns
    ''' Nothing and the new, empty cls_Param created above is kept.
    ''' </summary>
    Public Shared Function GetClass(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal eSearchField As ManageParameters.ReturnTypes, ByVal objSearchValue As Object, Optional ByVal bForceReloadParam As Boolean = False) As ManageParameters.cls_Param
        GetClass = New ManageParameters.cls_Param
        Try

            Dim DS As DataSet = GetDataset(typConnection, sParamName, eSearchField, objSearchValue, bForceReloadParam)
            If DS Is Nothing Then Exit Function

            ' The manager is expected to exist here, since GetDataset has already loaded through
            ' GetCachedParameters, which creates it.
            GetClass = typConnection.prmParameters.PopulateParam(DS, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Returns one cls_Param for each active row matching the caller's condition, unsorted; empty
    ''' on no match or error.
    ''' </summary>
    Public Shared Function GetParamList_Condition(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal sCondition As String) As List(Of ManageParameters.cls_Param)

        GetParamList_Condition = New List(Of ManageParameters.cls_Param)
        Try

            Dim DS As DataSet = GetDataset(typConnection, sParamName, True, False, sCondition, False)
            If DS Is Nothing Then Exit Function

            For i As Integer = 0 To DS.Tables(0).Rows.Count - 1
                GetParamList_Condition.Add(typConnection.prmParameters.PopulateParam(DS, i))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a view of a copy of this parameter's rows, so a caller may sort or edit it without
    ''' touching the shared cache.
    ''' </summary>
    Public Shared Function GetParamDataView(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal bActiveOnly As Boolean, ByVal bIncludeSorting As Boolean) As DataView
        GetParamDataView = New DataView
        Try

            Dim DS As DataSet = GetDataset(typConnection, sParamName, bActiveOnly, bIncludeSorting, False)
            If DS Is Nothing OrElse DS.Tables(0) Is Nothing Then
                ' The connector's last error is passed on because GetDataset has already swallowed
                ' its own exception.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Function
            End If

            Return DS.Tables(0).DefaultView

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Copies the rows of this parameter that match an optional condition into a new DataSet
    ''' holding one table named "Table".
    ''' </summary>
    Public Shared Function GetDataset(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal bActiveOnly As Boolean, ByVal bIncludeSorting As Boolean, sCondition As String, Optional ByVal bForceReloadParam As Boolean = False) As DataSet
        GetDataset = Nothing
        Try

            Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim Params As DataTable
            Dim dvParams As DataView

            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            If bActiveOnly Then
                If sCondition.Trim() <> "" Then
                    ' Example: "Code = 'A' OR Code = 'B'" with bActiveOnly becomes "(Code = 'A' OR
                    ' Code = 'B') AND Active = 1", and then gets " AND Param = ..." added below;
                    ' the brackets keep the OR inside the active filter.
                    sCondition = "(" & sCondition & ") AND Active = 1 "
                Else
                    sCondition &= "Active = 1 "
                End If
            End If

            If Trim(sCondition) <> "" Then
                sCondition &= " AND Param = " & dbc.Str2RowFilter(sParamName)
            Else
                ' With no condition and no active filter, only the parameter name restricts the
                ' rows.
                sCondition = "Param = " & dbc.Str2RowFilter(sParamName)
            End If
            dvParams.RowFilter = sCondition

            If bIncludeSorting Then
                dvParams.Sort = "Code"
            End If

            ' Count is never negative, so a DataSet is always built; when nothing matches it holds
            ' an empty table with the columns, unlike the field-search overload below.
            If dvParams.Count >= 0 Then
                GetDataset = New DataSet
                ' ToTable copies the filtered and sorted rows, so the returned DataSet does not
                ' share rows with the cache.
                GetDataset.Tables.Add(dvParams.ToTable("Table"))
            End If
            dvParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Convenience overload: no extra condition, so only the active filter and the parameter name
    ''' apply.
    ''' </summary>
    Public Shared Function GetDataset(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal bActiveOnly As Boolean, ByVal bIncludeSorting As Boolean, Optional ByVal bForceReloadParam As Boolean = False) As DataSet
        Return GetDataset(typConnection, sParamName, bActiveOnly, bIncludeSorting, "", bForceReloadParam)
    End Function


    ''' <summary>
    ''' Copies the rows whose search field equals the value, using the same value formatting as
    ''' GetValue. Returns Nothing when nothing matches, and also on a Nothing value, because GetType
    ''' then throws and the Catch returns the default.
    ''' </summary>
    Public Shared Function GetDataset(ByVal typConnection As clsConnectionVars, ByVal sParamName As String, ByVal eSearchField As ManageParameters.ReturnTypes, ByVal objSearchValue As Object, Optional ByVal bForceReloadParam As Boolean = False) As DataSet
        GetDataset = Nothing
        Try

            Dim sCondition As String = ""
            Dim Params As DataTable
            Dim dvParams As DataView

            Params = GetCachedParameters(typConnection, sParamName).tblParams
            dvParams = New DataView(Params)

            sCondition = eSearchField.ToString() & " = "
            Select Case objSearchValue.GetType().Name.ToUpper()
                Case "STRING" : sCondition &= typConnection.dbcConnector.Str2RowFilter(CStr(objSearchValue))
                Case "INT16", "INT32", "INT64", "DECIMAL", "LONG" : sCondition &= Convert.ToString(objSearchValue, Globalization.CultureInfo.InvariantCulture)
                Case Else : sCondition &= typConnection.dbcConnector.Str2RowFilter(CStr(objSearchValue))
            End Select

            sCondition &= " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvParams.RowFilter = sCondition
            If dvParams.Count > 0 Then
                GetDataset = New DataSet
                GetDataset.Tables.Add(dvParams.ToTable("Table"))
            End If
            dvParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '***************************************************************************
    Public Shared Function GetParamDescName(ByVal typConnection As clsConnectionVars, ByVal lParamDescID As Long) As String
        ' Returns the ParamDescHeader name for an ID, or "" for an ID of 0 or less, an unknown ID
        ' or an error. Found names are cached per database without expiry.
        Dim sNotFound As String = ""
        Try

            If lParamDescID > 0 Then
                Dim sCacheKey As String = ""
                sCacheKey = typConnection.dbcConnector.DatabaseName & ":" & lParamDescID
                Dim sName As String = _dicParamDescNames.GetOrAdd(sCacheKey, Function(sKey) LoadParamDescName(typConnection, lParamDescID))
                ' A failed or empty lookup is not kept, so a row added later is found on a later
                ' call.
                If sName Is Nothing Then
                    _dicParamDescNames.TryRemove(sCacheKey, Nothing)
                    Return sNotFound
                End If
                Return sName
            Else
                Return sNotFound
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sNotFound
    End Function

    ''' <summary>
    ''' Reads the name straight from the database; zero rows or more than one row give Nothing,
    ''' which GetParamDescName treats as not found.
    ''' </summary>
    Private Shared Function LoadParamDescName(ByVal typConnection As clsConnectionVars, ByVal lParamDescID As Long) As String
        Try
            ' The ID is a Long, so only its digits reach the query text.
            Dim sQry As String = " SELECT ParamName FROM ParamDescHeader WHERE ID = " & lParamDescID.ToString()
            Dim dv As DataView = typConnection.dbcConnector.GetDataView(sQry)
            If dv IsNot Nothing AndAlso dv.Count = 1 Then
                Return dv(0)("ParamName").ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '***************************************************************************
    Public Shared Function GetParamName(ByVal typConnection As clsConnectionVars, ByVal lParamID As Long) As String
        ' Same caching scheme as GetParamDescName, applied to Param rows by ID.
        Dim sNotFound As String = ""
        Try

            If lParamID > 0 Then
                Dim sCacheKey As String = ""
                sCacheKey = typConnection.dbcConnector.DatabaseName & ":" & lParamID

                Dim sName As String = _dicParamNames.GetOrAdd(sCacheKey, Function(sKey) LoadParamName(typConnection, lParamID))
                If sName Is Nothing Then
                    _dicParamNames.TryRemove(sCacheKey, Nothing)
                    Return sNotFound
                End If
                Return sName
            Else
                Return sNotFound
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sNotFound
    End Function

    ''' <summary>
    ''' Returns the first column of the single Param row with this ID, or Nothing when the row count
    ''' is not exactly one.
    ''' </summary>
    Private Shared Function LoadParamName(ByVal typConnection As clsConnectionVars, ByVal lParamID As Long) As String
        Try
            Dim sQry As String = " SELECT Param FROM Param WHERE ID = " & lParamID.ToString()
            Dim dv As DataView = typConnection.dbcConnector.GetDataView(sQry)
            If dv IsNot Nothing AndAlso dv.Count = 1 Then
                Return dv(0)(0).ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Drops every cached parameter table for every database, so each next lookup reloads; the two
    ''' name caches are kept.
    ''' </summary>
    Public Shared Sub Reset(ByVal typConnection As clsConnectionVars)
        _dicCachedParams.Clear()
    End Sub

    ''' <summary>
    ''' Drops the cached table of one parameter in the connection's database. Returns True even when
    ''' nothing was cached under that key, and False only on error.
    ''' </summary>
    Public Shared Function Reset(ByVal typConnection As clsConnectionVars, ByVal sClearSpecificParam As String) As Boolean
        Reset = False
        Try

            Dim sDbName = typConnection.dbcConnector.DatabaseName
            _dicCachedParams.TryRemove(sDbName & ":" & sClearSpecificParam, Nothing)

            Reset = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Asks the database directly, bypassing the cache, whether at least one active row has this
    ''' parameter name. It gives False on zero rows or on error.
    ''' </summary>
    Public Shared Function IsActiveParam(ByVal typConnection As clsConnectionVars, ByVal sParamParam As String) As Boolean
        Try

            Dim sSQL As String = ""
            sSQL = " SELECT COUNT(ID) FROM Param WHERE Param.Param = " & typConnection.dbcConnector.Str2SQL(sParamParam)
            sSQL &= " AND Active = 1 "

            ' COUNT always yields one row, so Rows(0) exists; the comparison is late-bound on the
            ' returned object.
            If typConnection.dbcConnector.GetDataTable(sSQL).Rows(0).Item(0) > 0 Then
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
