' Loads, validates, saves and post-processes sync configuration records kept in the SyncConfig
' table. Reading starts at GetSyncConfigs. It queries the rows through GetSyncConfigData and turns
' each row into a cls_SyncConfig with GetSyncConfigSingle, which maps the columns, creates the
' configured class by reflection and reads its Table and Field attributes. It then links
' dependants across the whole list with AddDependants and runs ValidateSyncConfig last, so
' validation always sees the fully linked list. Saving goes through UpdateSyncConfigs,
' InsertSyncConfig and UpdateSyncConfig, which execute SQL text built by the GetSQL_ helpers.
' ExecuteSyncConfigProcess finds configured process methods by name and calls them with a fixed
' three-argument signature, and the PostProcess functions here share that signature.
Imports System.Runtime.Remoting
Imports System.Text.RegularExpressions
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ManageParameters

Public Class clsSyncConfig
    ' Private Variables
    Private Shared _syncConfigClassCollection As New Dictionary(Of String, cls_SyncConfig)
    ''' <summary>
    ''' Text of the dependency tree built by PrintTree, one line per node, each ending in CR/LF. The
    ''' code only ever appends to it.
    ''' </summary>
    Private Shared _treeString As String = String.Empty

#Region "Public Functions"
    ''' <summary>
    ''' Writes back every added or modified row of the table, inserting a row when it is new or has
    ''' ID 0 and updating it otherwise. Returns False at the first save that fails, and rows after
    ''' it are not attempted. Because blnSuccess starts False, a table in which no row needed saving
    ''' also returns False, as does a caught exception.
    ''' </summary>
    Public Shared Function UpdateSyncConfigs(ByVal tblSyncConfigs As DataTable, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False
        Try
            ' Rows are saved one at a time with no surrounding transaction, so rows written before
            ' a failure stay written.
            For Each drwRow As DataRow In tblSyncConfigs.Rows
                ' Unchanged rows cost no database call.
                If drwRow.RowState <> DataRowState.Unchanged Then
                    Dim typSyncConfig As New cls_SyncConfig
                    With drwRow
                        typSyncConfig.ID = CLng(.Item("ID"))
                        typSyncConfig.FullClassName = .Item("ClassName").ToString()
                        ' A null direction becomes 0, which ValidateSyncConfig later reports as
                        ' the critical error "Sync Direction is set to zero".
                        If IsDBNull(.Item("SyncDirectionParamID")) Then
                            typSyncConfig.SyncDirectionParamID = 0
                        Else
                            typSyncConfig.SyncDirectionParamID = CInt(.Item("SyncDirectionParamID").ToString())
                        End If

                        ' The request time in the row is not read. Every save writes the same
                        ' fixed baseline timestamp at a +10:00 offset.
                        typSyncConfig.SyncRequestDateTime = New DateTimeOffset(2000, 1, 1, 0, 0, 0, New TimeSpan(10, 0, 0))
                        ' The object is freshly created, so these tests are true while the
                        ' property still holds the default DateTimeOffset (Nothing). In that case
                        ' the last GET and POST times are set to the same baseline as the request
                        ' time, so the SQL builders receive the baseline rather than the default
                        ' value.
                        If typSyncConfig.LastGetSyncDateTime = Nothing Then
                            typSyncConfig.LastGetSyncDateTime = New DateTimeOffset(2000, 1, 1, 0, 0, 0, New TimeSpan(10, 0, 0))
                        End If
                        If typSyncConfig.LastPostSyncDateTime = Nothing Then
                            typSyncConfig.LastPostSyncDateTime = New DateTimeOffset(2000, 1, 1, 0, 0, 0, New TimeSpan(10, 0, 0))
                        End If
                        typSyncConfig.WarehouseId = CLng(.Item("WarehouseID"))
                        typSyncConfig.Active = CBool(.Item("Active"))
                        ' A null interval or chunk size becomes 0. ValidateSyncConfig rejects a
                        ' zero interval, but zero chunk sizes are written as they are.
                        typSyncConfig.SyncInterval = CDec(If(.Item("SyncInterval") Is DBNull.Value, 0, .Item("SyncInterval")))
                        typSyncConfig.ChunkSizeGET = CInt(If(.Item("ChunkSizeGET") Is DBNull.Value, 0, .Item("ChunkSizeGET")))
                        typSyncConfig.ChunkSizePOST = CInt(If(.Item("ChunkSizePOST") Is DBNull.Value, 0, .Item("ChunkSizePOST")))
                        ' Guid.Parse throws on a null or malformed GUID cell. The Catch below
                        ' reports it and the method returns whatever blnSuccess held at that
                        ' moment.
                        typSyncConfig.GUID = System.Guid.Parse(.Item("GUID").ToString)
                        ' Only the insert path writes this value. GetSQL_Update_SyncConfig sets
                        ' the LastUpdated column with SYSDATETIMEOFFSET() on the server instead.
                        typSyncConfig.LastUpdated = DateTimeOffset.Now
                    End With

                    ' Or does not short-circuit, so both tests run. Either an ID of 0 or the Added
                    ' state sends the row to an insert.
                    If typSyncConfig.ID = 0 Or drwRow.RowState = DataRowState.Added Then
                        blnSuccess = InsertSyncConfig(typSyncConfig, typConnection)
                        ' InsertSyncConfig stores the connector's identity value in
                        ' typSyncConfig.ID on success. Copying it into the row keeps the table's
                        ' ID in step with the object.
                        drwRow.Item("ID") = typSyncConfig.ID
                    Else
                        blnSuccess = UpdateSyncConfig(typSyncConfig, typConnection)
                    End If

                    ' The first failing save ends the whole method with False.
                    If blnSuccess = False Then
                        Return blnSuccess
                    End If
                End If
            Next drwRow
        Catch ex As Exception
            ' Errors are reported through the connection's handler and not rethrown, so callers
            ' learn of failure only through the returned value.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function


    ''' <summary>
    ''' Loads one configuration by GUID through the full GetSyncConfigs pipeline, so the result is
    ''' instantiated, linked and validated. Because the list then holds only that row, its
    ''' dependants can be linked only through the UseParentFilter database lookup in
    ''' GetClassDependants. An empty GUID, or the string of Guid.Empty, loads every row, and the
    ''' first by FullClassName is returned.
    ''' </summary>
    Public Shared Function GetSyncConfig(ByVal typConnection As clsConnectionVars, ByVal sSyncConfigGUID As String) As cls_SyncConfig

        Dim lstSyncConfigs As New List(Of cls_SyncConfig)
        Dim typSyncConfig As New cls_SyncConfig
        Try
            lstSyncConfigs = GetSyncConfigs(typConnection, sSyncConfigGUID)
            ' If GetSyncConfigs returned Nothing, Count throws and the Catch reports it. Either
            ' way, an empty result leaves the new cls_SyncConfig created above as the return
            ' value, never Nothing.
            If lstSyncConfigs.Count > 0 Then
                typSyncConfig = lstSyncConfigs(0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSyncConfig
    End Function


    ''' <summary>
    ''' Returns the raw configuration rows, with the direction Param and warehouse code joined in,
    ''' for the warehouses whose GUIDs are given. The result is a DataSet, not objects.
    ''' InsertSyncConfigs expects rows in this shape.
    ''' </summary>
    Public Shared Function GetSyncConfigForWarehouse(ByVal typConnection As clsConnectionVars, ByVal lstGUID As List(Of Guid)) As DataSet
        Dim dsData As New DataSet

        Try
            Dim lstWarehouseGuidFilters As New List(Of icsSync.cls_Sync.SyncFilter)
            For Each warehouseGuid In lstGUID
                Dim filter = New icsSync.cls_Sync.SyncFilter("WarehouseId", warehouseGuid.ToString)
                lstWarehouseGuidFilters.Add(filter)
            Next

            ' The List(Of Guid) argument selects the private overload of GetSQL_SyncConfigExtra.
            ' That overload resolves each GUID to a local warehouse ID with one lookup per GUID
            ' and drops GUIDs it cannot resolve.
            Dim strSQL As String = GetSQL_SyncConfigExtra(typConnection, lstGUID)
            dsData = typConnection.dbcConnector.GetDataSet(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dsData
    End Function

    ''' <summary>
    ''' Copies configuration rows onto this database's warehouses. For each supplied warehouse row
    ''' it resolves the GUID to a local warehouse, selects the configuration rows carrying that
    ''' row's ID, and inserts each one with WarehouseId replaced by the local ID. The guard below
    ''' does nothing unless both data sets have a first table with at least one row.
    ''' </summary>
    Public Shared Sub InsertSyncConfigs(ByVal typConnection As clsConnectionVars, ByVal syncConfigs As DataSet, ByVal warehouses As DataSet)

        'Only if data is present
        If syncConfigs.Tables.Count <> 0 AndAlso syncConfigs.Tables(0).Rows.Count <> 0 AndAlso warehouses.Tables.Count <> 0 AndAlso warehouses.Tables(0).Rows.Count <> 0 Then
            Dim dtConfiguration = syncConfigs.Tables(0)
            Dim dtWarehouse = warehouses.Tables(0)

            ' One DataView is reused for every warehouse. Reassigning RowFilter re-filters it, so
            ' each pass sees only that warehouse's configuration rows.
            Dim dvBaseData As New DataView(dtConfiguration)
            For Each drWarehouse As DataRow In dtWarehouse.Rows

                'get warehouse Id
                Dim warehouseId As Long = drWarehouse("ID")
                ' The supplied ID matches the configuration rows' WarehouseId, while the GUID
                ' finds the matching local warehouse, whose ID may differ. Example: a supplied
                ' warehouse with ID 3 selects configuration rows with WarehouseId 3, and if its
                ' GUID belongs to local warehouse 12 they are inserted with WarehouseId 12.
                Dim warehouseGUID As Guid = Guid.Parse(drWarehouse("GUID").ToString)
                Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouseForGUID(typConnection, warehouseGUID)
                ' When the GUID is unknown locally, the warehouse and all its configuration rows
                ' are skipped.
                If typWarehouse IsNot Nothing Then
                    'Filter the data view based on the warehouse Id
                    Dim iWarehouseId As Long
                    iWarehouseId = typWarehouse.ID
                    ' The filter compares against the supplied ID, not the local one, because the
                    ' configuration rows still carry the source IDs at this point.
                    dvBaseData.RowFilter = "WarehouseId = " & CStr(warehouseId)

                    For Each drRowView As DataRowView In dvBaseData
                        'get syn configuration instance
                        Dim typSyncConfig As cls_SyncConfig = GetSyncConfigObject(typConnection, drRowView.Row)
                        ' The local warehouse ID replaces the source one. GetSQL_Insert_SyncConfig
                        ' guards the insert with IF NOT EXISTS on GUID, so a configuration whose
                        ' GUID is already present is not added again.
                        typSyncConfig.WarehouseId = iWarehouseId
                        'Save instance
                        InsertSyncConfig(typSyncConfig, typConnection)
                    Next
                End If
            Next
        End If


    End Sub


    ''' <summary>
    ''' Builds the complete configuration list. An empty sSyncConfigGUID, or the string of
    ''' Guid.Empty, loads every row; any other value loads the row with that GUID. The order of
    ''' steps matters: every item must exist before AddDependants can resolve names against the
    ''' list, and dependants must be linked before ValidateSyncConfig walks them. Returns Nothing if
    ''' anything throws.
    ''' </summary>
    Public Shared Function GetSyncConfigs(ByVal typConnection As clsConnectionVars, Optional sSyncConfigGUID As String = "") As List(Of cls_SyncConfig)
        Dim lstSyncConfig As List(Of cls_SyncConfig)
        Dim dtSyncConfigs As DataTable

        Try
            'Initialise Variables
            lstSyncConfig = New List(Of cls_SyncConfig)

            'Get SyncConfig Data 
            dtSyncConfigs = GetSyncConfigData(typConnection, sSyncConfigGUID).Tables(0)

            ' One item is produced per row. The New on the next line is replaced at once by the
            ' object GetSyncConfigSingle returns.
            For Each drSyncConfig As DataRow In dtSyncConfigs.Rows
                Dim typSyncConfig As New cls_SyncConfig

                ' Get SyncConfig
                typSyncConfig = GetSyncConfigSingle(typConnection, drSyncConfig)

                ' Add to list
                lstSyncConfig.Add(typSyncConfig)

            Next

            'Compile lists of dependant classes for each sync config item
            AddDependants(typConnection, lstSyncConfig)

            ' Validate the field properties
            ValidateSyncConfig(typConnection, lstSyncConfig)

            ' Sorting happens after validation, so it does not affect which errors are recorded.
            ' GetSyncConfig relies on this order when it takes the first item of an unfiltered
            ' load.
            lstSyncConfig = lstSyncConfig.OrderBy(Function(o) o.FullClassName).ToList()

            Return lstSyncConfig

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, so callers must handle a Nothing list.
        Return Nothing
    End Function


    ''' <summary>
    ''' Turns one query row into a working configuration. It maps the columns, creates the
    ''' configured class from its assembly and type names, attaches the helper for its kind (Class
    ''' or Param), and reads the class-level Table attribute and the Field attribute of each public
    ''' property and field. It then loads the configured process methods. Returns Nothing if any
    ''' step throws.
    ''' </summary>
    Public Shared Function GetSyncConfigSingle(ByVal typConnection As clsConnectionVars, ByVal rowSyncConfig As DataRow) As cls_SyncConfig

        Try
            ' Get SyncConfig
            Dim typSyncConfig As cls_SyncConfig = GetSyncConfigObject(typConnection, rowSyncConfig)

            ' Get SyncConfig Object
            Dim retClassObject As ObjectHandle = GetClassObject(typSyncConfig, typConnection)
            ' A class that cannot be found or created is reported here, and execution continues to
            ' the steps below.
            If retClassObject IsNot Nothing Then
                ' The handle from Activator.CreateInstance is unwrapped to the real instance, and
                ' the instance's runtime type is stored alongside it.
                typSyncConfig.SyncConfigObject = retClassObject.Unwrap
                typSyncConfig.SyncConfigObjectType = retClassObject.Unwrap.GetType
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Unable to retrieve class object for " & typSyncConfig.FullClassName, MsgBoxStyle.Critical)
            End If

            ' Instantiate type and get meta data
            typSyncConfig = GetSyncConfigInstance(typConnection, typSyncConfig)

            ' Get Class Attributes
            Dim Class_Type = typSyncConfig.SyncConfigObject.GetType()

            ' Get Class Level Attributes
            Dim Class_Attributes = Attribute.GetCustomAttributes(Class_Type).ToList

            ' Must have the SyncConfig.Table Attribute
            If Class_Attributes.Count <> 0 Then
                ' Only an attribute whose exact type is icsSync.cls_Sync.Table matches, because
                ' the test compares GetType with Is rather than allowing subclasses.
                ' SyncConfigClassAttributes is assigned only when one is found, and
                ' ValidateSyncConfig reports a missing Table attribute when it is Nothing.
                Dim Class_SyncConfigTable = DirectCast(Class_Attributes.Where(Function(f) f.GetType() Is GetType(icsSync.cls_Sync.Table)).FirstOrDefault, icsSync.cls_Sync.Table)
                If Class_SyncConfigTable IsNot Nothing Then
                    typSyncConfig.SyncConfigClassAttributes = Class_SyncConfigTable
                End If
            End If

            ' Get Class Property Fields
            Dim Class_Properties = Class_Type.GetProperties()
            ' GetProperties with no binding flags returns public properties only, instance and
            ' static, so non-public members carrying the Field attribute are not seen.
            For Each PropertyInfo In Class_Properties
                ' TypeId returns the attribute's Type unless the attribute overrides it, so again
                ' only the exact Field type matches, and the first such attribute is used.
                Dim ClassSyncConfigField = DirectCast(PropertyInfo.GetCustomAttributes().Where(Function(p) p.TypeId Is GetType(Global.icsSync.cls_Sync.Field)).FirstOrDefault, icsSync.cls_Sync.Field)
                If ClassSyncConfigField IsNot Nothing Then
                    ' Every member with a Field attribute is recorded, whether synced or not, so
                    ' validation can see fields that are not synced.
                    Dim neClassSyncConfigField As New icsSync.cls_Sync.ClassField
                    neClassSyncConfigField.Name = PropertyInfo.Name
                    neClassSyncConfigField.FieldAttributes = ClassSyncConfigField
                    neClassSyncConfigField.FieldType = PropertyInfo.PropertyType
                    typSyncConfig.SyncConfigClassFields.Add(neClassSyncConfigField)

                    ' Only members marked Sync add a column: DBFieldName when set, otherwise the
                    ' member name. In Visual Basic a Nothing string equals String.Empty, so a
                    ' missing DBFieldName also falls back to the member name. Example: a property
                    ' CustomerCode with Sync set and DBFieldName "CustCode" adds CustCode; with
                    ' DBFieldName empty it adds CustomerCode.
                    If ClassSyncConfigField.Sync Then
                        If ClassSyncConfigField.DBFieldName = String.Empty Then
                            typSyncConfig.SyncColumns.Add(PropertyInfo.Name)
                        Else
                            typSyncConfig.SyncColumns.Add(ClassSyncConfigField.DBFieldName)
                        End If
                    End If

                End If
            Next

            ' Get Class Variable Fields
            Dim Class_Variables = Class_Type.GetFields()
            ' Public fields are scanned after properties, so in SyncConfigClassFields and
            ' SyncColumns every property entry comes before every field entry.
            For Each FieldInfo In Class_Variables
                Dim ClassSyncConfigField = DirectCast(FieldInfo.GetCustomAttributes().Where(Function(p) p.TypeId Is GetType(Global.icsSync.cls_Sync.Field)).FirstOrDefault, icsSync.cls_Sync.Field)
                If ClassSyncConfigField IsNot Nothing Then
                    Dim neClassSyncConfigField As New icsSync.cls_Sync.ClassField
                    neClassSyncConfigField.Name = FieldInfo.Name
                    neClassSyncConfigField.FieldAttributes = ClassSyncConfigField
                    neClassSyncConfigField.FieldType = FieldInfo.FieldType
                    typSyncConfig.SyncConfigClassFields.Add(neClassSyncConfigField)

                    If ClassSyncConfigField.Sync Then
                        If ClassSyncConfigField.DBFieldName = String.Empty Then
                            typSyncConfig.SyncColumns.Add(FieldInfo.Name)
                        Else
                            typSyncConfig.SyncColumns.Add(ClassSyncConfigField.DBFieldName)
                        End If
                    End If

                End If
            Next

            ' Get SyncConfigProcesses
            typSyncConfig.SyncConfigProcesses = clsSyncConfigProcess.GetSyncConfigProcess(typSyncConfig, typConnection)

            ' Return
            Return typSyncConfig

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs every configured process whose RunMode and Host both match, in list order, through
    ''' reflection. Each method is looked up by name on its MethodType and called with
    ''' (typConnection, parameter, processResults), which is why the PostProcess functions below
    ''' share that exact signature. Returns True when no process matches. Returns False as soon as a
    ''' class is missing or a method name is not found, and later processes are then not run.
    ''' </summary>
    Public Shared Function ExecuteSyncConfigProcess(ByVal typConnection As clsConnectionVars, ByVal runMode As cls_SyncConfigProcess.SyncRunMode, ByVal processHost As cls_SyncConfigProcess.SyncHost, ByVal syncConfig As cls_SyncConfig, ByVal parameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal processResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Dim blnSuccess As Boolean = False

        Try

            ' Iterate through methods
            If syncConfig.SyncConfigProcesses.Count > 0 Then
                ' A process is selected only when both RunMode and Host equal the requested
                ' values. The Where keeps the stored order, so processes run in the order
                ' GetSyncConfigProcess returned them.
                Dim processes As List(Of cls_SyncConfigProcess) _
                    = syncConfig.SyncConfigProcesses.Where(Function(p) p.RunMode = runMode And p.Host = processHost).ToList
                If processes.Count > 0 Then
                    For Each typSyncConfigSyncConfigProcess As cls_SyncConfigProcess In processes
                        ' ClassExists searches only assemblies already loaded in the AppDomain. A
                        ' class in an assembly that is not yet loaded counts as missing and stops
                        ' the whole run.
                        If ClassExists(typSyncConfigSyncConfigProcess.MethodAssemblyName, typSyncConfigSyncConfigProcess.MethodClassName, typConnection) = False Then
                            blnSuccess = False
                            Return blnSuccess
                        End If

                        ' IgnoreCase lets "postprocesssalesorders" find PostProcessSalesOrders,
                        ' and NonPublic lets private methods such as SomethingMethod_1 be found.
                        ' Static is required, so an instance method of the same name is not found.
                        ' If two static overloads share the name, GetMethod throws
                        ' AmbiguousMatchException, which the Catch reports before returning False.
                        Dim retMethodInfo As Reflection.MethodInfo = typSyncConfigSyncConfigProcess.MethodType.GetMethod(typSyncConfigSyncConfigProcess.MethodName,
                                                                                                                        Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                        If retMethodInfo Is Nothing Then
                            Return blnSuccess
                        Else
                            ' The target object is ignored for static methods. An exception thrown
                            ' inside the target arrives wrapped in a TargetInvocationException,
                            ' and the Catch below reports it before returning False.
                            Dim SyncProcessSuccess As Boolean = CBool(retMethodInfo.Invoke(typSyncConfigSyncConfigProcess.MethodObject, New Object() {typConnection, parameter, processResults}))
                        End If
                    Next
                End If
            End If

            ' Reached only when every selected process was found and invoked without throwing.
            blnSuccess = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Creates the configured class from AssemblyName and SyncClassType and returns the
    ''' ObjectHandle for the caller to unwrap. Returns Nothing when the type is not in a loaded
    ''' assembly or creation throws, for example when the class has no public parameterless
    ''' constructor.
    ''' </summary>
    Private Shared Function GetClassObject(ByVal syncConfig As cls_SyncConfig, ByVal typConnection As clsConnectionVars) As ObjectHandle

        Dim objRetObjectHandle As ObjectHandle
        Try
            ' Ensure class is available
            If ClassExists(syncConfig.AssemblyName, syncConfig.SyncClassType, typConnection) = True Then
                ' Creation happens only after ClassExists has found the type among loaded
                ' assemblies, so this call does not need to load an assembly by name.
                objRetObjectHandle = System.Activator.CreateInstance(syncConfig.AssemblyName, syncConfig.SyncClassType)
                Return objRetObjectHandle
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Attaches the ISyncConfigMethod helper that matches the configuration's kind:
    ''' DBStructure.clsSync for Class configurations and DBStructure.cls_ParamSync for Param ones.
    ''' Any other SyncConfigType leaves SyncConfigClassMethod as it was. The same object that came
    ''' in is returned; the result is Nothing only on an exception, such as a created type that does
    ''' not implement the interface.
    ''' </summary>
    Private Shared Function GetSyncConfigInstance(ByVal typConnection As clsConnectionVars, ByVal typSyncConfig As cls_SyncConfig) As cls_SyncConfig

        Try
            Dim objRetObjectHandle As ObjectHandle = Nothing

            ' Dynamically include class file
            If typSyncConfig.SyncConfigType = SyncConfigType.Class Then
                ' No ClassExists check guards these calls, so Activator resolves the DBStructure
                ' assembly by name, loading it if needed.
                objRetObjectHandle = System.Activator.CreateInstance("DBStructure", "DBStructure.clsSync")
            ElseIf typSyncConfig.SyncConfigType = SyncConfigType.Param Then
                objRetObjectHandle = System.Activator.CreateInstance("DBStructure", "DBStructure.cls_ParamSync")
            End If

            ' Instantiate instance and get meta data
            If objRetObjectHandle IsNot Nothing Then
                ' CType to the interface throws InvalidCastException if the created type does not
                ' implement ISyncConfigMethod.
                typSyncConfig.SyncConfigClassMethod = CType(objRetObjectHandle.Unwrap, cls_SyncConfig.ISyncConfigMethod)
            End If

            Return typSyncConfig
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Maps one row in the GetSQL_SyncConfigExtra shape onto a new cls_SyncConfig, with no
    ''' reflection. Columns are read in the order below, and the first failing conversion stops the
    ''' mapping. The error is reported and the partly filled object is still returned, never
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetSyncConfigObject(ByVal typConnection As clsConnectionVars, ByVal drSyncConfig As DataRow) As cls_SyncConfig

        Dim typSyncConfig As New cls_SyncConfig
        Try

            ' Populate Instance
            typSyncConfig.ID = CLng(drSyncConfig.Item("ID"))
            typSyncConfig.FullClassName = drSyncConfig.Item("ClassName").ToString()
            ' Unlike UpdateSyncConfigs, this method does not default null direction, chunk size or
            ' interval values. CInt or CDec on DBNull throws and ends the mapping.
            typSyncConfig.SyncDirectionParamID = CInt(drSyncConfig.Item("SyncDirectionParamID"))
            ' SyncDirection, Source, Destination and BothWayFlag come from the Param row joined on
            ' SyncDirectionParamID. When no Param row matches, the LEFT JOIN gives nulls: ToString
            ' turns them into empty strings, and the query's CASE turns the flag into False.
            typSyncConfig.SyncDirectionText = drSyncConfig.Item("SyncDirection").ToString()
            typSyncConfig.Source = drSyncConfig.Item("Source").ToString()
            typSyncConfig.Destination = drSyncConfig.Item("Destination").ToString()
            typSyncConfig.BothWayFlag = CBool(drSyncConfig.Item("BothWayFlag"))

            typSyncConfig.ChunkSizeGET = CInt(drSyncConfig.Item("ChunkSizeGET"))
            typSyncConfig.ChunkSizePOST = CInt(drSyncConfig.Item("ChunkSizePOST"))
            ' Null GUID columns map to Guid.Empty instead of failing.
            typSyncConfig.LastGetSyncGUID = If(IsDBNull(drSyncConfig.Item("LastGetSyncGUID")), Guid.Empty, Guid.Parse(drSyncConfig.Item("LastGetSyncGUID").ToString()))
            typSyncConfig.LastPostSyncGUID = If(IsDBNull(drSyncConfig.Item("LastPostSyncGUID")), Guid.Empty, Guid.Parse(drSyncConfig.Item("LastPostSyncGUID").ToString()))
            typSyncConfig.WarehouseId = CLng(drSyncConfig.Item("WarehouseId"))
            ' WarehouseCode comes from the LEFT JOIN on WMS_Warehouse and is empty when no
            ' warehouse row matches.
            typSyncConfig.WarehouseCode = drSyncConfig.Item("WarehouseCode").ToString()
            typSyncConfig.Active = Convert.ToBoolean(drSyncConfig.Item("Active"))
            typSyncConfig.GUID = If(IsDBNull(drSyncConfig.Item("GUID")), Guid.Empty, Guid.Parse(drSyncConfig.Item("GUID").ToString()))

            ' The stored number is converted straight to the enum, so a number with no named
            ' member becomes an undefined enum value, not an error.
            typSyncConfig.SyncStatus = CType(drSyncConfig.Item("SyncStatus"), SyncStatus)

            typSyncConfig.SyncInterval = CDec(drSyncConfig.Item("SyncInterval"))
            ' The date columns may be null, and a null leaves the property as the new object holds
            ' it. Values pass through ToString and CDate, a round trip through text in the current
            ' culture's date format.
            If drSyncConfig.Item("LastUpdated") IsNot DBNull.Value Then
                typSyncConfig.LastUpdated = CDate(drSyncConfig.Item("LastUpdated").ToString)
            End If

            If drSyncConfig.Item("SyncRequestDateTime") IsNot DBNull.Value Then
                typSyncConfig.SyncRequestDateTime = CDate(drSyncConfig.Item("SyncRequestDateTime").ToString)
            End If

            If drSyncConfig.Item("LastGetSyncDateTime") IsNot DBNull.Value Then
                typSyncConfig.LastGetSyncDateTime = CDate(drSyncConfig.Item("LastGetSyncDateTime").ToString)
            End If

            If drSyncConfig.Item("LastPostSyncDateTime") IsNot DBNull.Value Then
                typSyncConfig.LastPostSyncDateTime = CDate(drSyncConfig.Item("LastPostSyncDateTime").ToString)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSyncConfig
    End Function

    ''' <summary>
    ''' Runs the configuration query for one GUID, or for all rows when the GUID is empty. Only an
    ''' Error result from DatasetIsEmpty is reported; an empty result is passed back for the caller
    ''' to handle.
    ''' </summary>
    Private Shared Function GetSyncConfigData(ByVal typConnection As clsConnectionVars, Optional syncConfigGUID As String = "") As DataSet
        Dim dsDataset As New DataSet
        Dim strSQL As String

        Try

            strSQL = GetSQL_SyncConfigExtra(typConnection, syncConfigGUID)

            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' The error reported here is the connector's stored exception, not a thrown one, so it
            ' must be fetched with GetErrorException.
            If typConnection.dbcConnector.DatasetIsEmpty(dsDataset) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dsDataset
    End Function


    ''' <summary>
    ''' Searches assemblies already loaded into the current AppDomain. It looks for one whose simple
    ''' name, the part of FullName before the first comma, equals assemblyName, and in it a type
    ''' whose FullName equals className. Both comparisons are case-sensitive.
    ''' </summary>
    Private Shared Function ClassExists(ByVal assemblyName As String, ByVal className As String, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False
        Try
            For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                ' Example: assemblyName "DBStructure" matches a FullName that begins
                ' "DBStructure," followed by the version, culture and key parts.
                If asm.FullName.Split(","c)(0) = assemblyName Then
                    For Each item As Object In asm.GetTypes()
                        ' FullName includes the namespace, and nested types use a plus sign, as in
                        ' Outer+Inner. If GetTypes throws for an assembly with types that cannot
                        ' load, the Catch reports it and the search ends with False, even if a
                        ' later assembly holds the class.
                        If item.FullName = className Then
                            Return True
                        End If
                    Next item
                End If
            Next asm
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Links dependants in three passes over the same list: names from class and field attributes,
    ''' Param foreign keys, then two-part lookup keys. Each pass appends to
    ''' SyncConfigDependantClasses, which the ordering loop in ValidateSyncConfig reads. Any of the
    ''' passes may also query the database.
    ''' </summary>
    Private Shared Sub AddDependants(ByVal typConnection As clsConnectionVars, ByVal syncConfigList As List(Of cls_SyncConfig))
        Try
            GetClassDependants(typConnection, syncConfigList)
            GetParamDependants(typConnection, syncConfigList)
            Get2PartKeys(typConnection, syncConfigList)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves dependant class names against the list by case-insensitive FullClassName.
    ''' Class-level names come from the Table attribute's ClassLevelDependants, separated by
    ''' semicolons. Field-level names come from each synced Field's DependantClass. A class already
    ''' in SyncConfigDependantClasses is not added twice, and a field naming its own class is
    ''' ignored.
    ''' </summary>
    Private Shared Sub GetClassDependants(ByVal typConnection As clsConnectionVars, ByVal syncConfigList As List(Of cls_SyncConfig))
        Try
            ' ToList gives a snapshot, so the loop enumerates a copy of the list.
            For Each syncConfigItem As cls_SyncConfig In syncConfigList.ToList()
                ' Class Level Dependant Classes
                ' Only add those that are specifically stated in the cls_Sync Class Attributes
                If syncConfigItem.SyncConfigClassAttributes.ClassLevelDependants <> String.Empty AndAlso syncConfigItem.SyncConfigClassAttributes.ClassLevelDependants IsNot Nothing Then
                    ' In Visual Basic a Nothing string equals String.Empty, so a missing list and
                    ' an empty one both skip this block. Example: "Ns.ClassA;Ns.ClassB" yields two
                    ' names. Entries are not trimmed, so in "Ns.ClassA; Ns.ClassB" the second name
                    ' keeps its leading space and matches no FullClassName.
                    Dim lstSyncClassLevelDependants = syncConfigItem.SyncConfigClassAttributes.ClassLevelDependants.Split(";"c).ToList

                    If lstSyncClassLevelDependants.Count > 0 Then
                        For Each strClassLevelDependant As String In lstSyncClassLevelDependants
                            Dim strClassname As String = strClassLevelDependant
                            ' The lookup ignores WarehouseId, so when the same class is configured
                            ' for two warehouses, the first one in the list is linked. Names that
                            ' match nothing are skipped here, and ValidateSyncConfig reports them
                            ' as not in the sync list.
                            Dim typSyncConfigSourceClass = (From typSync In syncConfigList
                                                            Where typSync.FullClassName.ToUpper = strClassname.ToUpper).FirstOrDefault

                            If typSyncConfigSourceClass IsNot Nothing Then
                                ' The duplicate check also compares FullClassName without case.
                                If (From typSync In syncConfigItem.SyncConfigDependantClasses Where typSync.FullClassName.ToUpper = strClassname.ToUpper).FirstOrDefault Is Nothing Then
                                    syncConfigItem.SyncConfigDependantClasses.Add(typSyncConfigSourceClass)
                                End If
                            End If
                        Next
                    End If
                End If


                ' Iterate through fields and checks for Field Level Dependant Classes
                For Each typSyncConfigField As icsSync.cls_Sync.ClassField In syncConfigItem.SyncConfigClassFields
                    ' Field-level dependants: the name is taken from the field's Field attribute,
                    ' and the blocks below handle only synced fields that name another class.
                    If typSyncConfigField.FieldAttributes.DependantClass <> String.Empty Then
                        Dim strFieldDependantClass As String = typSyncConfigField.FieldAttributes.DependantClass
                        If syncConfigItem.FullClassName.ToUpper <> strFieldDependantClass.ToUpper Then

                            If typSyncConfigField.FieldAttributes.Sync Then
                                ' The name is recorded on the field even when no configuration for
                                ' it exists, so a field's DependantClasses can name classes that
                                ' are not in the list.
                                typSyncConfigField.DependantClasses.Add(New icsSync.cls_Sync.DependantClass With {.Name = strFieldDependantClass})
                                Dim typSyncConfigSourceClass = (From typSync In syncConfigList
                                                                Where typSync.FullClassName.ToUpper = strFieldDependantClass.ToUpper).FirstOrDefault

                                ' When the dependant is not in the list and the field asks for the
                                ' parent filter, the configuration for that class at the parent's
                                ' warehouse is looked up in the database. The first match's GUID
                                ' is then loaded through GetSyncConfig. That call runs the full
                                ' GetSyncConfigs pipeline, including its own AddDependants and
                                ' ValidateSyncConfig, so this step can recurse.
                                If (typSyncConfigSourceClass Is Nothing) AndAlso typSyncConfigField.FieldAttributes.UseParentFilter Then
                                    'Here Check for if  there is no perant warehouse for this dependent class then use perent classes warehouse
                                    Dim strWarehouseCode As String = "SELECT TOP 1 GUID FROM SyncConfig WHERE Classname = " & typConnection.dbcConnector.Str2SQL(typSyncConfigField.FieldAttributes.DependantClass) & " AND WarehouseID = " & syncConfigItem.WarehouseId
                                    ' Str2SQL formats the class name for the query; WarehouseId is
                                    ' a Long and is concatenated directly.
                                    Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(strWarehouseCode)
                                    ' Only a non-empty result (False) triggers the load. An error
                                    ' or an empty result leaves the dependant unresolved.
                                    If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = DBConnector.TrueFalseErrorType.False Then
                                        typSyncConfigSourceClass = GetSyncConfig(typConnection, dtsResults.Tables(0).Rows(0)("GUID").ToString)
                                    End If
                                End If

                                ' An object loaded from the database is linked to this item but is
                                ' not added to syncConfigList.
                                If typSyncConfigSourceClass IsNot Nothing Then
                                    If (From typSync In syncConfigItem.SyncConfigDependantClasses Where typSync.FullClassName.ToUpper = strFieldDependantClass.ToUpper).FirstOrDefault Is Nothing Then
                                        syncConfigItem.SyncConfigDependantClasses.Add(typSyncConfigSourceClass)
                                    End If
                                End If
                            End If

                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Links Param configurations to the configurations their numeric fields reference.
    ''' GetParamReferenceData supplies two tables, ParamDescHeader and ParamForeignKeys. A
    ''' configuration's param name is its FullClassName upper-cased with the text "PARAM." removed,
    ''' and each foreign-key row names a field NumField&lt;n&gt; and the table it points to.
    ''' </summary>
    Private Shared Sub GetParamDependants(ByVal typConnection As clsConnectionVars, ByVal syncConfigList As List(Of cls_SyncConfig))
        Try
            Dim MyClsSync As New clsSync

            ' The reference data is loaded once per call and shared by every Param configuration
            ' in the loop.
            Dim dsParamRefData As DataSet = MyClsSync.GetParamReferenceData(typConnection)

            Dim dtParamDescHeader As DataTable = dsParamRefData.Tables("ParamDescHeader")
            Dim dtParamForeignKeys As DataTable = dsParamRefData.Tables("ParamForeignKeys")

            ' Only configurations whose SyncConfigType is Param take part in this pass.
            Dim lstParamSyncConfigs As List(Of cls_SyncConfig) = syncConfigList.Where(Function(a) a.SyncConfigType = SyncConfigType.Param).ToList

            For Each typSyncConfig As cls_SyncConfig In lstParamSyncConfigs.ToList()
                Dim dvParamDescHeader As New DataView(dtParamDescHeader)
                ' Example: FullClassName "Param.Colours" becomes "COLOURS". Replace removes every
                ' occurrence of "PARAM.", not only a leading one. Whether the upper-cased name
                ' matches lower-case data depends on the DataTable's CaseSensitive setting, which
                ' is False unless set.
                dvParamDescHeader.RowFilter = "ParamName = '" & typSyncConfig.FullClassName.ToUpper.Replace(("Param.").ToUpper, "") & "'"

                ' A configuration with no header row is skipped, and so is one with no foreign-key
                ' rows.
                If dvParamDescHeader.Count > 0 Then
                    Dim dvParamForeignKeys As New DataView(dtParamForeignKeys)
                    dvParamForeignKeys.RowFilter = "ParamName = '" & typSyncConfig.FullClassName.ToUpper.Replace(("Param.").ToUpper, "") & "'"
                    If dvParamForeignKeys.Count > 0 Then
                        For Each drParamForeignKey As DataRowView In dvParamForeignKeys
                            Dim ParamDescHeaderTable As String = String.Empty
                            Dim ParamName As String = String.Empty
                            Dim FKRow As DataRow = drParamForeignKey.Row
                            ParamName = "Param." & FKRow("paramName").ToString()
                            ' A non-zero RefParamId means the key points at another Param table,
                            ' named "Param." plus TableName. A zero means it points at an ordinary
                            ' class, found by matching TableName case-insensitively against each
                            ' configuration's Table attribute Name.
                            If CLng(FKRow("RefParamId")) <> 0 Then
                                ParamDescHeaderTable = "Param." & FKRow("TableName").ToString()
                            Else
                                Dim typSyncConfigSourceClass = (From typSync In syncConfigList
                                                                Where typSync.SyncConfigClassAttributes IsNot Nothing AndAlso typSync.SyncConfigClassAttributes.Name.ToUpper = FKRow("TableName").ToUpper).FirstOrDefault
                                If typSyncConfigSourceClass IsNot Nothing Then
                                    ParamDescHeaderTable = typSyncConfigSourceClass.FullClassName
                                Else
                                    ParamDescHeaderTable = "DBStructure.cls_???????????????????"
                                End If
                            End If

                            ' Example: FieldCounter 3 selects the class field named NumField3,
                            ' compared without case.
                            Dim FieldName As String = "NumField" & FKRow("FieldCounter").ToString()
                            Dim ParamForeignKeysField As icsSync.cls_Sync.ClassField = typSyncConfig.SyncConfigClassFields.Where(Function(f) f.Name.ToUpper = FieldName.ToUpper).FirstOrDefault
                            ' Self-references are not linked. The dependant name is recorded on
                            ' the field, and the configuration is linked when the list contains
                            ' it.
                            If typSyncConfig.FullClassName.ToUpper() <> ParamDescHeaderTable.ToUpper Then
                                ParamForeignKeysField.DependantClasses.Add(New icsSync.cls_Sync.DependantClass With {.Name = ParamDescHeaderTable})
                                Dim typSyncConfigSourceClass = (From typSync In syncConfigList
                                                                Where typSync.FullClassName.ToUpper = ParamDescHeaderTable.ToUpper).FirstOrDefault
                                If typSyncConfigSourceClass IsNot Nothing Then
                                    typSyncConfig.SyncConfigDependantClasses.Add(typSyncConfigSourceClass)
                                End If
                            End If
                        Next
                    End If

                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' For each field whose Field attribute names a LookupTableName, this asks the database which
    ''' Param tables are referenced by the values stored in the configuration's own table. It then
    ''' links the configurations whose TableName matches and flags them IsLookupDependancy. A field
    ''' whose query finds nothing gets a dependant named "Param" instead.
    ''' </summary>
    Private Shared Sub Get2PartKeys(ByVal typConnection As clsConnectionVars, ByVal syncConfigList As List(Of cls_SyncConfig))

        Dim strSQL As String
        Try
            For Each typSyncConfig In syncConfigList.ToList()
                ' Only fields with a non-empty LookupTableName are considered; in Visual Basic a
                ' Nothing name also counts as empty.
                Dim the2PartFields As List(Of icsSync.cls_Sync.ClassField) = typSyncConfig.SyncConfigClassFields.Where(Function(p) p.FieldAttributes.LookupTableName <> String.Empty).ToList

                For Each the2PartField As icsSync.cls_Sync.ClassField In the2PartFields
                    Dim stbSQL As New Text.StringBuilder()
                    Dim strReferenceFieldName As String = the2PartField.FieldAttributes.LookupReferenceTableFieldName
                    ' LookupTableName must contain a dot, and the part after the first dot is the
                    ' Param value used in the query. Example: "Param.UNITS" gives UNITS. Without a
                    ' dot, index 1 is out of range and the Catch ends the pass.
                    Dim strReferenceFieldValue As String = the2PartField.FieldAttributes.LookupTableName.Split("."c)(1)
                    Dim strTargetReferenceFieldName As String = the2PartField.FieldAttributes.LookupTableFieldName
                    Dim strFieldName As String = the2PartField.Name
                    Dim strSyncConfigTableName As String = typSyncConfig.TableName

                    ' Param is joined to itself. The r1 rows belong to the lookup Param named
                    ' above and have a target field value found among the distinct values of this
                    ' field in the configuration's table. The r2 row is the one r1's reference
                    ' field points at, and its Description is returned as a table name. Example:
                    ' with target field NumField1 and reference field NumField2, each distinct
                    ' field value selects r1 rows whose NumField1 equals it, and each r1.NumField2
                    ' names an r2 row.
                    stbSQL.AppendLine("SELECT DISTINCT ")
                    stbSQL.AppendLine(" r2.ID,")
                    stbSQL.AppendLine(" r2.Description AS TableName")
                    stbSQL.AppendLine(" FROM")
                    stbSQL.AppendLine(" Param AS r1")
                    stbSQL.AppendLine(" INNER JOIN Param AS r2")
                    stbSQL.AppendLine(" ON r1." & strReferenceFieldName & " = r2.ID")
                    stbSQL.AppendLine(" WHERE r1.Param = '" & strReferenceFieldValue & "'")
                    stbSQL.AppendLine(" AND r1." & strTargetReferenceFieldName)
                    stbSQL.AppendLine(" IN")
                    stbSQL.AppendLine(" (")
                    stbSQL.AppendLine(" SELECT DISTINCT")
                    stbSQL.AppendLine(" " & strFieldName)
                    stbSQL.AppendLine(" FROM " & strSyncConfigTableName)
                    stbSQL.AppendLine(" )")
                    strSQL = stbSQL.ToString()

                    ' One query runs per lookup field per configuration.
                    Dim dtResults As DataTable = typConnection.dbcConnector.GetDataTable(strSQL)
                    For Each drTableResults As DataRow In dtResults.Rows
                        Dim strTableName As String = drTableResults("TableName").ToString()
                        the2PartField.DependantClasses.Add(New icsSync.cls_Sync.DependantClass With {.Name = strTableName})
                        ' Matching here is by TableName, not FullClassName, without case.
                        ' IsLookupDependancy is set on the shared object, so every other
                        ' configuration linked to the same item sees it.
                        Dim typSyncConfigSourceClass = (From typSync In syncConfigList
                                                        Where typSync.TableName.ToUpper = strTableName.ToUpper).FirstOrDefault
                        If typSyncConfigSourceClass IsNot Nothing Then
                            typSyncConfigSourceClass.IsLookupDependancy = True
                            typSyncConfig.SyncConfigDependantClasses.Add(typSyncConfigSourceClass)
                        End If
                    Next

                    ' Only a result that exists but has no rows adds the generic "Param"
                    ' dependant.
                    If Not dtResults Is Nothing AndAlso dtResults.Rows.Count = 0 Then
                        the2PartField.DependantClasses.Add(New icsSync.cls_Sync.DependantClass With {.Name = "Param"})
                    End If
                Next
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Records critical errors on each configuration in two phases. The first loop checks items one
    ''' by one: duplicate class per warehouse, zero direction or interval, instance and base type,
    ''' the Table attribute, class-level dependants, presence of fields, and, for Class items, that
    ''' the columns exist in the database. The second phase validates fields in dependency order and
    ''' reports items that make no progress as circular references. Errors go through AddError;
    ''' nothing is thrown to the caller.
    ''' </summary>
    Private Shared Sub ValidateSyncConfig(ByVal typConnection As clsConnectionVars, ByVal syncConfigList As List(Of cls_SyncConfig))
        Try

            Dim Errors As String = String.Empty

            Dim SyncConfigListCount As Integer = 0

            For Each cls_SyncConfig As cls_SyncConfig In syncConfigList
                ' And does not short-circuit here. Each item counts itself, so a count above 1
                ' means another item shares the class name, ignoring case, and the warehouse, and
                ' every member of that group gets the error. Example: two entries for Ns.ClassA at
                ' WarehouseId 4 both get it; the same class at warehouses 4 and 5 does not.
                Dim countFullClassName As Integer = syncConfigList.Where(Function(c) c.FullClassName.ToUpper = cls_SyncConfig.FullClassName.ToUpper And c.WarehouseId = cls_SyncConfig.WarehouseId).ToList.Count()
                If countFullClassName > 1 Then
                    Dim typSyncConfig As cls_SyncConfig = cls_SyncConfig
                    typSyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = "SyncConfig : " & cls_SyncConfig.ClassName & " and WarehouseId : " & cls_SyncConfig.WarehouseId.ToString & " is duplicated", .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                End If

                ' Errors is reused as the message for each check; only its value at the AddError
                ' call matters.
                If cls_SyncConfig.SyncDirectionParamID = 0 Then
                    Errors = "Sync Direction is set to zero"
                    cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                End If

                If cls_SyncConfig.SyncInterval = 0 Then
                    Errors = "Sync Interval cannot be zero"
                    cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                End If

                ' Class items must derive from icsSync.cls_Sync and Param items from cls_Param.
                If cls_SyncConfig.SyncConfigObject Is Nothing Then
                    Errors = "Class could not be instantiated"
                    cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                Else
                    ' IsSubclassOf is False for the base type itself, so an instance of exactly
                    ' cls_Sync or cls_Param fails its check.
                    Dim iClassType As Type = cls_SyncConfig.SyncConfigObject.GetType()
                    If cls_SyncConfig.SyncConfigType = SyncConfigType.Class Then
                        If Not iClassType.IsSubclassOf(GetType(icsSync.cls_Sync)) Then
                            Errors = "Class does not inherit cls_Sync"
                            cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                        End If
                    ElseIf cls_SyncConfig.SyncConfigType = SyncConfigType.Param Then
                        If Not iClassType.IsSubclassOf(GetType(cls_Param)) Then
                            Errors = "Class does not inherit ManageParameters.cls_Param"
                            cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                        End If
                    End If
                End If

                ' If we have the cls_Sync.Table Attribute
                If cls_SyncConfig.SyncConfigClassAttributes IsNot Nothing Then

                    ' The comparison with String.Empty treats Nothing as blank too, in this test
                    ' and in the SyncType test below.
                    If cls_SyncConfig.SyncConfigClassAttributes.Name = String.Empty Then
                        Errors = "cls_Sync.Table Table property is blank"
                        cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                    End If

                    If cls_SyncConfig.SyncConfigClassAttributes.SyncType = String.Empty Then
                        Errors = "cls_Sync.Table SyncType property is blank"
                        cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                    End If

                    ' Each class-level name not in the list, found but inactive, or found with
                    ' errors adds an error. SyncConfigErrorCount is read as it stands at this
                    ' point of the loop, so errors the dependant receives later in the same loop
                    ' are not seen here.
                    If cls_SyncConfig.SyncConfigClassAttributes.ClassLevelDependants <> String.Empty AndAlso cls_SyncConfig.SyncConfigClassAttributes.ClassLevelDependants IsNot Nothing Then
                        Dim lstSyncClassLevelDependants = cls_SyncConfig.SyncConfigClassAttributes.ClassLevelDependants.Split(";"c).ToList
                        If lstSyncClassLevelDependants.Count > 0 Then
                            For Each strClassLevelDependant As String In lstSyncClassLevelDependants
                                Dim strClassname As String = strClassLevelDependant
                                Dim typSyncConfigSourceClass = (From typSync In syncConfigList Where typSync.FullClassName.ToUpper = strClassname.ToUpper).FirstOrDefault
                                If typSyncConfigSourceClass Is Nothing Then
                                    Errors = "Class Level Dependant class" & strClassname & " is not in the sync list"
                                    cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                                Else
                                    If Not typSyncConfigSourceClass.Active Then
                                        Errors = "Class Level Dependant class " & strClassname & " is not active"
                                        cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)

                                    End If
                                    If typSyncConfigSourceClass.SyncConfigErrorCount > 0 Then
                                        Errors = "Class Level Dependant class " & strClassname & " has errors"
                                        ' A class that lists itself does not receive the
                                        ' has-errors message for its own errors.
                                        If (cls_SyncConfig.FullClassName.ToUpper <> strClassname.ToUpper) Then
                                            cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                                        End If

                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    ' GetSyncConfigSingle assigns SyncConfigClassAttributes only when it finds the
                    ' Table attribute, so this branch covers classes without one.
                    Errors = "Class does not have cls_Sync.Table attribute"
                    cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                End If

                ' Check for fields here
                If cls_SyncConfig.SyncConfigClassFields.Count = 0 Then
                    ' Counts every member with a Field attribute, synced or not, so a class whose
                    ' Field members are all unsynced passes this check.
                    Errors = "There are no fields or properties defined for syncing"
                    cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                End If

                ' Only Class items are checked against the database. If CheckSQLColumnsExists
                ' fails, its message is added once, compared without case against the messages
                ' already recorded.
                If cls_SyncConfig.SyncConfigType = SyncConfigType.Class Then
                    Dim MyClsSync As New clsSync

                    Dim retCheck As icsSync.cls_Sync.SyncResult = MyClsSync.CheckSQLColumnsExists(typConnection, cls_SyncConfig)
                    If Not retCheck.IsSuccessful Then
                        ' First ensure the error has not already been added
                        If cls_SyncConfig.SyncConfigErrors.Where(Function(d) d.Message.ToUpper = retCheck.Message.ToUpper()).FirstOrDefault Is Nothing Then
                            cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = retCheck.Message, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                        End If
                    End If
                End If

            Next

            ' Need to do circular refereces check here
            Dim ProcessSyncConfigList As List(Of cls_SyncConfig) = syncConfigList.Where(Function(c) c.ValidationCompleted = False).ToList()
            ' Phase two handles the items not yet marked ValidationCompleted, ordered by
            ' FullClassName so each pass visits them in the same order.
            ProcessSyncConfigList = ProcessSyncConfigList.OrderBy(Function(o) o.FullClassName).ToList()
            Dim SyncConfigCount As Integer = ProcessSyncConfigList.Count()

            ' Each pass validates the items whose blocking dependants are done and then removes
            ' them. The loop ends when none remain or a pass completes nothing. Example: A's field
            ' names B, and B has none. Pass 1 sees B unfinished, so A waits and B completes; pass
            ' 2 completes A. If B's field also named A, neither completes in either pass, the
            ' remainder stays 2, and both get the circular-reference error.
            While SyncConfigCount > 0

                For Each cls_SyncConfig As cls_SyncConfig In ProcessSyncConfigList

                    ' Scenario one. Dependant classes have no errors and are Active so we can validate fields and foreign keys for this class
                    Dim isValid As Boolean = False
                    ' And does not short-circuit. A dependant equal to the item itself never
                    ' blocks it.
                    Dim countDependantClass As List(Of cls_SyncConfig) = cls_SyncConfig.SyncConfigDependantClasses.Where(Function(d) d.ValidationCompleted = False And d.FullClassName.ToUpper() <> cls_SyncConfig.FullClassName.ToUpper()).ToList
                    If countDependantClass.Count = 0 Then
                        isValid = True
                    Else
                        ' Loop inside the dependantclasses to see if current class depend on each other
                        isValid = True
                        For Each dependantcls_SyncConfig As cls_SyncConfig In countDependantClass
                            ' A dependant blocks only when a field not marked IgnoreValidation
                            ' names it in its Field attribute. Dependants linked only at class
                            ' level, through Param foreign keys or through lookup keys do not
                            ' delay validation.
                            If (cls_SyncConfig.SyncConfigClassFields.Where(Function(f) f.FieldAttributes.IgnoreValidation = False And f.FieldAttributes.DependantClass.ToUpper = dependantcls_SyncConfig.FullClassName.ToUpper).ToList.Count()) > 0 Then
                                isValid = False
                                Exit For
                            End If
                        Next
                    End If

                    ' Items that are not valid yet are left for the next pass and stay in
                    ' ProcessSyncConfigList.
                    If isValid = True Then

                        ' Iterate through fields getting Dependant Classes
                        For Each typSyncConfigField As icsSync.cls_Sync.ClassField In cls_SyncConfig.SyncConfigClassFields

                            ' Field checks apply only to synced fields not marked
                            ' IgnoreValidation, and they use the DependantClass named in the Field
                            ' attribute.
                            If typSyncConfigField.FieldAttributes.Sync = True And typSyncConfigField.FieldAttributes.IgnoreValidation = False Then

                                ' check foreign keys class is active
                                Dim strFieldDependantClass As String = typSyncConfigField.FieldAttributes.DependantClass
                                If strFieldDependantClass <> String.Empty Then

                                    ' Check class exists in sync config list
                                    Dim typSyncConfigSourceClass = (From typSync In syncConfigList
                                                                    Where typSync.FullClassName.ToUpper = strFieldDependantClass.ToUpper).FirstOrDefault

                                    ' Does Dependant Class exist
                                    ' Is Dependant Class Active
                                    ' Does Dependant Class have any errors
                                    If typSyncConfigSourceClass Is Nothing Then
                                        Errors = "Dependant class " & strFieldDependantClass & " in not in the sync list"
                                        ' The message check adds the not-in-list error to a field
                                        ' only once.
                                        If typSyncConfigField.ClassFieldErrors.Where(Function(d) d.Message.ToUpper = Errors.ToUpper).FirstOrDefault Is Nothing Then
                                            typSyncConfigField.ClassFieldErrors.Add(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors})
                                            cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                                        End If

                                    Else
                                        ' An inactive dependant is reported both on the field and
                                        ' on the configuration.
                                        If Not typSyncConfigSourceClass.Active Then
                                            Errors = "Dependant class " & strFieldDependantClass & " is not active"
                                            typSyncConfigField.ClassFieldErrors.Add(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors})
                                            cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                                        End If
                                        ' A dependant named by this field blocks the item until
                                        ' that dependant completes, so its own phase-two errors
                                        ' are recorded before this count is read. A field naming
                                        ' its own class gets the field error but not the
                                        ' configuration error.
                                        If typSyncConfigSourceClass.SyncConfigErrorCount > 0 Then
                                            Errors = "Dependant class " & strFieldDependantClass & " has errors"
                                            typSyncConfigField.ClassFieldErrors.Add(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical})
                                            If (cls_SyncConfig.FullClassName.ToUpper <> strFieldDependantClass.ToUpper()) Then
                                                cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                                            End If
                                        End If
                                    End If
                                End If ' end strFieldDependantClass <> string.empty then

                            End If

                        Next

                        ' Mark as this cls_SyncConfig as validated
                        cls_SyncConfig.ValidationCompleted = True
                    End If

                Next

                ' The list is rebuilt from the remaining items, so completed items never come
                ' back.
                ProcessSyncConfigList = ProcessSyncConfigList.Where(Function(d) d.ValidationCompleted = False).ToList()
                SyncConfigCount = ProcessSyncConfigList.Count

                ' Check we are not in a circular reference loop
                ' if two iterations no progress is being made, a circular reference should have been introduced
                If SyncConfigListCount = SyncConfigCount Then
                    ' Example message: with ClassA and ClassB left it reads "Circular references
                    ' ClassA, ClassB", using ClassName. The Remove call strips the trailing comma.
                    ' If the first pass completes everything, the remainder 0 equals the starting
                    ' 0, and this block runs with an empty list, adds no error, and leaves the
                    ' loop.
                    Errors = "Circular references "
                    ' Circuar reference error
                    For Each cls_SyncConfig As cls_SyncConfig In ProcessSyncConfigList
                        Errors &= " " & cls_SyncConfig.ClassName & ","
                    Next
                    ' Every entry ends in a comma, and the fixed prefix ends in a space, so Remove
                    ' always has a character to strip.
                    Errors = Errors.Remove(Errors.Length - 1, 1)

                    For Each cls_SyncConfig As cls_SyncConfig In ProcessSyncConfigList
                        cls_SyncConfig.AddError(New icsSync.cls_Sync.ClassFieldError With {.Message = Errors, .ErrorType = icsSync.cls_Sync.ErrorType.Critical}, False)
                    Next

                    Exit While
                End If

                ' This pass's remainder becomes the value the next pass is compared against.
                SyncConfigListCount = SyncConfigCount

            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a text tree of dependants to _treeString, depth first. Below the last child the
    ''' indent grows by three spaces, below the others by "|  ", so vertical bars join the open
    ''' branches. Example: called with indent "" and last True for A, whose children are B and C,
    ''' and B has child D: it prints "+- A", "   +- B", "   |  +- D", "   +- C".
    ''' </summary>
    Private Shared Sub PrintTree(ByVal typConnection As clsConnectionVars, syncConfig As cls_SyncConfig, indent As String, last As Boolean)

        Try

            _treeString &= indent + "+- " + syncConfig.ClassName + vbCrLf
            ' The indent passed to the children is the parent's indent plus the new segment; the
            ' parent's own line has already been written.
            indent += If(last, "   ", "|  ")

            Dim i As Integer = 0
            For i = 0 To syncConfig.SyncConfigDependantClasses.Count - 1
                ' Example key: parent Ns.A with child Ns.B gives "Ns.A:Ns.B".
                Dim strClassName As String = syncConfig.FullClassName & ":" & syncConfig.SyncConfigDependantClasses(i).FullClassName
                ' A repeated edge is printed with a Circular Reference note, and Exit Sub ends
                ' this node's listing, so siblings after it are not printed.
                If _syncConfigClassCollection.ContainsKey(strClassName) Then
                    _treeString &= indent + "+- " + syncConfig.SyncConfigDependantClasses(i).ClassName + " ( Circular Reference )" + vbCrLf
                    Exit Sub
                End If

                _syncConfigClassCollection.Add(strClassName, syncConfig)

                ' last is True only for the final child, which decides the indent of everything
                ' below it.
                PrintTree(typConnection, syncConfig.SyncConfigDependantClasses(i), indent, i = syncConfig.SyncConfigDependantClasses.Count - 1)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "SyncType : cls_Sync.SyncFilterProcess.PostAllFilters"
#Region "Methods"
    ''' <summary>
    ''' Has the three-argument signature ExecuteSyncConfigProcess invokes. It writes its name to the
    ''' console and returns True. It is Private, yet still reachable, because the method lookup
    ''' includes NonPublic.
    ''' </summary>
    Private Shared Function SomethingMethod_1(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Console.WriteLine("Executing Method : SomethingMethod_1")
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same signature and behaviour as SomethingMethod_1, writing its own name.
    ''' </summary>
    Private Shared Function SomethingMethod_2(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Console.WriteLine("Executing Method : SomethingMethod_2")
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same signature and behaviour as SomethingMethod_1, writing its own name.
    ''' </summary>
    Private Shared Function SomethingMethod_3(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Console.WriteLine("Executing Method : SomethingMethod_3")
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region
#End Region

#Region "Common SQL Functions - Used by multiple post process methods"

    ''' <summary>
    ''' Builds a VALUES list with one GUID per row. The post processes join it as INNER JOIN (...)
    ''' AS RESULTS(GUID). A result with an empty GUID contributes its SyncResultGUIDs instead of its
    ''' own GUID. Example: one result with g1 and one with Guid.Empty and SyncResultGUIDs {g2, g3}
    ''' give "VALUES ('g1')", then ",('g2')" and ",('g3')" on the following lines. An empty input
    ''' returns only "VALUES ".
    ''' </summary>
    Private Shared Function GetSQL_GUIDValues(ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As String
        Dim stbSQL As New System.Text.StringBuilder
        Dim blnFirstFlag As Boolean = True

        stbSQL.Append("VALUES ")
        For Each typSyncResult As icsSync.cls_Sync.SyncResult In lstProcessResults
            ' Takes the else branch when the GUID is set or when SyncResultGUIDs is Nothing, so an
            ' empty GUID with no list emits the empty GUID itself. An empty GUID with an empty
            ' list emits nothing.
            If typSyncResult.GUID = Guid.Empty AndAlso typSyncResult.SyncResultGUIDs IsNot Nothing Then
                For Each NeoGUID As Guid In typSyncResult.SyncResultGUIDs
                    ' blnFirstFlag is shared by both branches, so every row except the first is
                    ' preceded by a comma.
                    If blnFirstFlag = False Then
                        stbSQL.Append(",")
                    End If
                    blnFirstFlag = False

                    stbSQL.AppendLine("('" & NeoGUID.ToString() & "')")
                Next
            Else
                If blnFirstFlag = False Then
                    stbSQL.Append(",")
                End If
                blnFirstFlag = False

                stbSQL.AppendLine("('" & typSyncResult.GUID.ToString() & "')")
            End If
        Next
        ' Each row ends in a line break from AppendLine, and the callers append the closing
        ' parenthesis and alias after it.
        Return stbSQL.ToString()
    End Function

#End Region

#Region "SyncType : cls_Sync.SyncFilterProcess.PostAllFilters"
#Region "Methods"
    ''' <summary>
    ''' For each synced stock transaction GUID, loads the matching rows with IsProcessed = 0 and
    ''' applies each one to stock levels through UpdateStockLevels, in its own transaction.
    ''' Deadlocks are retried while ShouldRetryDeadlock allows it; any other failure ends that
    ''' transaction's attempts, and the loop moves on. Returns False if any transaction gave up,
    ''' False at once on a query error, and True otherwise, including when nothing matched.
    ''' </summary>
    Public Shared Function PostProcessStockTransactions(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try

            Dim stbSQL As New System.Text.StringBuilder
            Dim dtsResults As DataSet
            Dim typTxn As cls_WMS_StockTransaction
            Dim blnSuccess As Boolean
            Dim blnDBDeadLocked As Boolean
            Dim intRetry As Integer

            ' Nothing is logged or queried for an empty or missing list.
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            LogData("------------------------------------------------------------------------------ Start ------------------------------------------------------------------------------")

            LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            For Each typTransactionLog In lstProcessResults

                stbSQL.Clear()

                ' Rows with IsProcessed other than 0 are excluded, so a GUID with no such row does
                ' nothing.
                stbSQL.AppendLine("SELECT * FROM WMS_StockTransaction WHERE GUID = ")
                stbSQL.AppendLine("'" & typTransactionLog.GUID.ToString() & "'")
                stbSQL.AppendLine(" AND IsProcessed = 0 ")

                LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL: " & stbSQL.ToString.Replace(vbNewLine, " "))
                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)

                ' Only a query error aborts. An empty result falls through and the row loop below
                ' runs zero times.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                End Select

                LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): dtsResults.Tables(0).Rows: " & dtsResults.Tables(0).Rows.Count)

                For intCount As Integer = 0 To dtsResults.Tables(0).Rows.Count - 1
                    ' Populate_WMS_StockTransaction reads row intCount of the data set's first
                    ' table.
                    typTxn = clsStockTransaction.Populate_WMS_StockTransaction(dtsResults, typConnection, intCount)

                    LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): TxnQty: " & typTxn.Qty)

                    ' The retry counter and success flag are reset for each transaction, so each
                    ' gets its own retry allowance. intRetry is only reset here; any change to it
                    ' happens inside ShouldRetryDeadlock.
                    intRetry = 0
                    blnSuccess = False

                    ' Each attempt opens a transaction, applies the stock update for this one
                    ' transaction, and commits. A failure at any step rolls back before deciding
                    ' whether to retry.
                    While blnSuccess = False

                        LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): BeginTran")
                        blnSuccess = typConnection.dbcConnector.BeginTransaction()

                        If blnSuccess = True Then

                            ' Update the current stock level for linked product and bin
                            blnSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(New List(Of cls_WMS_StockTransaction) From {typTxn}, typConnection, True, False)

                        End If

                        If blnSuccess = True Then
                            blnSuccess = typConnection.dbcConnector.CommitTransaction()
                        End If

                        LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): CommitTran")

                        If blnSuccess = False Then
                            typConnection.dbcConnector.RollbackTransaction()

                            ' IsDeadlock looks at the connector's last stored exception. Any
                            ' failure other than a deadlock is reported and also makes the final
                            ' result False.
                            If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) = True Then

                                ' When no more retries are allowed, the transaction stays rolled
                                ' back and the loop moves to the next row.
                                If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, intRetry, typConnection) = False Then
                                    blnDBDeadLocked = True
                                    Exit While
                                End If
                            Else

                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                blnDBDeadLocked = True
                                Exit While
                            End If
                        End If
                    End While
                Next
            Next

            LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Done")
            LogData("------------------------------------------------------------------------------ End ------------------------------------------------------------------------------")

            ' blnDBDeadLocked is set both by a deadlock that ran out of retries and by any other
            ' failed transaction. Either one makes the call return False, even though later
            ' transactions were still attempted.
            If blnDBDeadLocked = True Then Return False

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' For each synced invoice, checks whether a first debtor transaction exists. An invoice
    ''' already marked updated without one is reset to not updated, given the INVOICE_STATUS ID for
    ''' value 0, and passed through clsInvoiceUpdate.InvoiceUpdate. A query error returns False.
    ''' </summary>
    Public Shared Function PostProcessDebtorInvoice(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Dim stbSQL As New Text.StringBuilder

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True ' Nothing to do
            End If

            Dim dtsResults As DataSet

            ' The document type ID is looked up once, outside the loop, from the DOCUMENT_REF_TYPE
            ' parameter for Debtor_Invoice.
            Dim lTransID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", CLng(eDocumentReferenceType.Debtor_Invoice), ReturnTypes.NumField1, False)
            Dim typInvoice As cls_FMS_InvoiceHeader

            For Each typSyncResult In lstProcessResults
                stbSQL.Clear()
                ' FirstTransID is the ID of a debtor transaction of that document type tied to
                ' this invoice. For a credit note (CreditNotesInvoiceID > 0) the transaction must
                ' reference the original invoice and carry this note as payment reference;
                ' otherwise it must reference the invoice itself. It is NULL when none exists.
                stbSQL.AppendLine("SELECT FMS_InvoiceHeader.*, " &
                                  "(SELECT TOP 1 ID FROM FMS_DebtorTransaction WHERE DocumentTypeID = " & lTransID)
                stbSQL.AppendLine("AND ((FMS_InvoiceHeader.CreditNotesInvoiceID > 0 AND FMS_DebtorTransaction.DocumentReferenceID = FMS_InvoiceHeader.CreditNotesInvoiceID")
                stbSQL.AppendLine(" AND FMS_DebtorTransaction.PaymentReferenceID = FMS_InvoiceHeader.ID) ")
                stbSQL.AppendLine(" OR (FMS_InvoiceHeader.CreditNotesInvoiceID = 0 AND FMS_DebtorTransaction.DocumentReferenceID = FMS_InvoiceHeader.ID))" & ") AS FirstTransID ")
                stbSQL.AppendLine(" FROM FMS_InvoiceHeader ")
                stbSQL.AppendLine(" WHERE FMS_InvoiceHeader.GUID = '" & typSyncResult.GUID.ToString & "'")

                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)

                ' Only an Error result returns False; an empty result is handled by the row-count
                ' test below.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = DBConnector.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                End If

                If dtsResults.Tables(0).Rows.Count = 0 Then
                    Return True ' Nothing to do
                End If

                For Each drResults As DataRow In dtsResults.Tables(0).Rows
                    typInvoice = clsInvoiceHeader.Populate_FMS_InvoiceHeader(drResults, typConnection)
                    ' Val of the text of a NULL FirstTransID is 0, so the second test is true
                    ' exactly when no first transaction exists.
                    If typInvoice.InvoiceUpdated = DBConnector.YesNoType.Yes AndAlso Not Val(drResults("FirstTransID").ToString) > 0 Then
                        ' Set invoice to status to not updated
                        typInvoice.InvoiceUpdated = YesNoType.No
                        ' The status is resolved from the INVOICE_STATUS parameter for value 0.
                        typInvoice.StatusID = clsParamVar.GetID(typConnection, "INVOICE_STATUS", 0, ReturnTypes.NumField1, False)
                        Dim typInvoiceUpdate As cls_InvoiceUpdate = clsInvoiceUpdate.GetInvoiceUpdateFromInvoice(typInvoice.ID, typConnection, typInvoice, False)
                        ' ReDim to -1 gives a zero-length array, so the update runs with no
                        ' BAS_Detail entries.
                        ReDim typInvoiceUpdate.BAS_Detail(-1)
                        clsInvoiceUpdate.InvoiceUpdate(typInvoiceUpdate, False, typConnection, True)
                    End If
                Next

            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the synced menu rows in one IN query. For DataWizard items it rewrites the encrypted
    ''' MenuName to "mnudatawizardreport" plus the custom document ID and renames the [Function]
    ''' Code from the old plain name to the new one. All changed menus and the renames are written
    ''' in one transaction. A transaction failure is reported and rolled back; only an exception
    ''' returns False.
    ''' </summary>
    Public Shared Function PostProcessMenuStructure(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean

        Try
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            Dim lstMenuStructuresToUpdate As New List(Of cls_MenuStructure)
            Dim dtsResults As DataSet
            Dim blnFirstFlag As Boolean = True
            ' Example: GUIDs g1 and g2 give SELECT * FROM MenuStructure WHERE GUID IN(g1, g2),
            ' with each value formatted by Str2SQL and separated by ", ".
            Dim strSQL As String = "SELECT * FROM MenuStructure WHERE GUID IN("
            For Each typSyncResult As icsSync.cls_Sync.SyncResult In lstProcessResults
                If blnFirstFlag = False Then
                    strSQL &= ", "
                End If
                blnFirstFlag = False

                strSQL &= typConnection.dbcConnector.Str2SQL(typSyncResult.GUID.ToString())
            Next
            strSQL &= ")"
            dtsResults = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty result leaves lstMenuStructuresToUpdate empty, and an Error result is
            ' reported just below.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = TrueFalseErrorType.False Then
                For Each drResults As DataRow In dtsResults.Tables(0).Rows
                    lstMenuStructuresToUpdate.Add(clsMenuStructure.Populate_MenuStructure(drResults, typConnection))
                Next
            End If

            If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Dim stbSQL_functionRename As New Text.StringBuilder
            For Each typSyncResult In lstProcessResults

                ' Results are matched to loaded menus by GUID.
                Dim typUpdatedMenu As cls_MenuStructure = lstMenuStructuresToUpdate.Where(Function(x) x.GUID = typSyncResult.GUID).FirstOrDefault

                ' Only saved items (ID > 0) of the DataWizard type are renamed; And does not
                ' short-circuit.
                If typUpdatedMenu.ID > 0 And typUpdatedMenu.MenuItemTypeEnum = enumLANTAVIAMenuItemType.DataWizard Then

                    ' Decrypt and Encrypt are called on strTempCode itself, and the code reads the
                    ' variable after each call as the decrypted or the encrypted text. Example:
                    ' CustomDocumentID 27 gives the plain code mnudatawizardreport27. It is
                    ' encrypted back into MenuName, and [Function] rows carrying the old plain
                    ' code are renamed to it.
                    Dim strTempCode As String = typUpdatedMenu.MenuName
                    gEncryption.Decrypt(strTempCode)
                    Dim strOldCode As String = strTempCode

                    strTempCode = "mnudatawizardreport" & typUpdatedMenu.CustomDocumentID
                    Dim strNewCode As String = strTempCode
                    gEncryption.Encrypt(strTempCode)
                    typUpdatedMenu.MenuName = strTempCode
                    ' _IsModified marks the item for the save loop below.
                    typUpdatedMenu._IsModified = True

                    ' The renames build up as one batch of UPDATE statements, run after the menu
                    ' saves.
                    stbSQL_functionRename.AppendLine("UPDATE [Function] SET Code = " & typConnection.dbcConnector.Str2SQL(strNewCode) & " WHERE Code = " & typConnection.dbcConnector.Str2SQL(strOldCode))
                End If

            Next

            ' If BeginTransaction fails, nothing is saved and the rollback path below runs.
            Dim blnSuccess As Boolean = typConnection.dbcConnector.BeginTransaction()
            If blnSuccess Then
                For Each typUpdatedMenu In lstMenuStructuresToUpdate

                    ' Or does not short-circuit. Only menus that were changed or moved are
                    ' written.
                    If typUpdatedMenu._IsModified = True Or typUpdatedMenu._PositionChanged = True Then
                        strSQL = clsMenuStructure.GetSQL_Update_MenuStructure(typUpdatedMenu, typConnection)
                        blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                Next
                ' The rename batch runs only while blnSuccess is True after the save loop.
                If blnSuccess = True Then
                    blnSuccess = typConnection.dbcConnector.ExecSQL(stbSQL_functionRename.ToString)
                End If
            End If
            If blnSuccess = True Then
                blnSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' Reached after commit or rollback.
            Return True

        Catch ex As Exception
            ' An exception rolls back any open transaction before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies sales order values onto the linked invoice header: NumField1 gets the order ID,
    ''' ReceiverID the DestinationID, and NumField2 to NumField9 the salesman, warehouse, excise
    ''' duty, delivery run, destination area, dispatch bin, carrier and direct-invoice flag. One
    ''' UPDATE covers all synced orders. True is returned unless an exception occurs.
    ''' </summary>
    Public Shared Function PostProcessSalesOrders(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Dim stbSQL As New Text.StringBuilder
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            ' The invoice is found through SalesOrder.InvoiceID, so orders without an invoice are
            ' not joined and are left out.
            stbSQL.AppendLine("UPDATE FMS_InvoiceHeader SET NumField1 = SalesOrder.ID, ReceiverID = SalesOrder.DestinationID ")
            stbSQL.AppendLine(", NumField2 = SalesOrder.SalesmanID ")
            stbSQL.AppendLine(", NumField3 = SalesOrder.WarehouseID ")
            stbSQL.AppendLine(", NumField4 = SalesOrder.ExciseDutyAmount ")
            stbSQL.AppendLine(", NumField5 = SalesOrder.DeliveryRunID ")
            stbSQL.AppendLine(", NumField6 = SalesOrder.DestinationAreaID ")
            stbSQL.AppendLine(", NumField7 = SalesOrder.DispatchBinID ")
            stbSQL.AppendLine(", NumField8 = SalesOrder.CarrierID ")
            stbSQL.AppendLine(", NumField9 = SalesOrder.IsDirectInvoice ")
            stbSQL.AppendLine(" FROM SalesOrder ")
            stbSQL.AppendLine("INNER JOIN FMS_InvoiceHeader ON FMS_InvoiceHeader.ID = SalesOrder.InvoiceID ")
            stbSQL.AppendLine("INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            ' RESULTS(GUID) names the single column of the VALUES list, so the join keeps only
            ' orders whose GUID was synced.
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrder.GUID ")

            typConnection.dbcConnector.ExecSQL(stbSQL.ToString)
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Works on the synced sales order lines. It copies each line's ProductID into NumField9 of the
    ''' matching invoice line. It refreshes UnitCost and ProductCostProvisionalFlag from the newest
    ''' effective ProductCost for orders in Complete, Invoiced or Action status. It then runs
    ''' CorrectSalesOrderWHCommitments once per distinct warehouse of the lines.
    ''' </summary>
    Public Shared Function PostProcessSalesOrderLines(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean

        Try
            Dim stbSQL As New Text.StringBuilder

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            ' NumField9 is set on the invoice lines only.
            stbSQL.AppendLine("UPDATE FMS_InvoiceLines SET NumField9 = SalesOrderLine.ProductID ")
            stbSQL.AppendLine(" FROM SalesOrder ")
            stbSQL.AppendLine(" INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = SalesOrder.ID ")
            ' Invoice lines are matched to order lines by invoice and by TextField4 equal to the
            ' line number.
            stbSQL.AppendLine("INNER JOIN FMS_InvoiceLines ON FMS_InvoiceLines.InvoiceHeaderID = SalesOrder.InvoiceID AND FMS_InvoiceLines.TextField4 = SalesOrderLine.LineNumber ")
            stbSQL.AppendLine("INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrderLine.GUID ")

            stbSQL.AppendLine()
            ' The cost is taken from the newest ProductCost row effective on or before the
            ' despatch date, or the order date when there is none. ISNULL gives cost 0 and flag 0
            ' when no row is effective by then. Example: costs effective on day 1 and day 10 with
            ' despatch on day 7 pick the day-1 cost.
            stbSQL.AppendLine("UPDATE SalesOrderLine Set UnitCost = ISNULL((Select TOP 1 CostPrice FROM ProductCost WHERE ProductID = SalesOrderLine.ProductID ")
            stbSQL.AppendLine(" And EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC), 0) ")
            stbSQL.AppendLine(", ProductCostProvisionalFlag = ISNULL((Select TOP 1 ProvisionalFlag FROM ProductCost WHERE ProductID = SalesOrderLine.ProductID ")
            stbSQL.AppendLine(" And EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC), 0) ")
            stbSQL.AppendLine(" FROM SalesOrderLine ")
            stbSQL.AppendLine(" INNER JOIN SalesOrder On SalesOrder.ID = SalesOrderLine.SalesOrderID ")
            stbSQL.AppendLine("INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrderLine.GUID ")

            ' The status IDs come from the SALES_ORDER_PHYSICAL_STATUS parameter values for
            ' Complete, Invoiced and Action, resolved when the SQL is built.
            stbSQL.AppendLine(" WHERE SalesOrder.OperationalStatusID IN (" & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", CLng(eSalesOrdPhysicalStatus.Complete), ReturnTypes.NumField1, False))
            stbSQL.AppendLine("," & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", CLng(eSalesOrdPhysicalStatus.Invoiced), ReturnTypes.NumField1, False))
            stbSQL.AppendLine("," & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", CLng(eSalesOrdPhysicalStatus.Action), ReturnTypes.NumField1, False))
            stbSQL.AppendLine(")")

            typConnection.dbcConnector.ExecSQL(stbSQL.ToString)

            stbSQL.AppendLine("SELECT DISTINCT SalesOrderLine.WarehouseID FROM SalesOrderLine INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrderLine.GUID ")

            Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(stbSQL.ToString())

            ' An Error result is reported and the method still returns True. An empty result does
            ' nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    For Each drResults As DataRow In dtsResults.Tables(0).Rows
                        ' The stored procedure receives the warehouse ID concatenated into the
                        ' statement, one call per distinct warehouse.
                        typConnection.dbcConnector.ExecSQL("EXEC CorrectSalesOrderWHCommitments " & drResults("WarehouseID"))
                    Next
                Case DBConnector.TrueFalseErrorType.True

            End Select

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For synced purchase order lines, finds stock-transfer orders still in Entered status, not
    ''' yet post-processed, and with a line not fully received. For each, it creates the stock
    ''' transfer adjustments in one transaction and flags the order PostProcessed. It then copies
    ''' the sales order line unit cost into LocalLandedUnitCost where they differ and runs
    ''' CorrectWHOnOrderQuantities per warehouse. The returned value comes from the landed-cost
    ''' UPDATE.
    ''' </summary>
    Public Shared Function PostProcessPurchaseOrderLines(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Dim stbSQL As New System.Text.StringBuilder
            Dim dtsResults As DataSet
            Dim typPurchaseOrder As cls_PurchaseOrder = Nothing
            Dim blnSuccess As Boolean = True

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            LogData("***** PostProcessPurchaseOrderLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            For Each typSyncResult In lstProcessResults
                stbSQL.Clear()
                stbSQL.AppendLine("SELECT DISTINCT PurchaseOrder.ID AS PurchaseOrderID")
                stbSQL.AppendLine(" FROM PurchaseOrderLine")
                stbSQL.AppendLine(" INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID ")
                ' The test PostProcessed = 0 pairs with the final update below, which sets the
                ' flag once the adjustments commit.
                stbSQL.AppendLine(" WHERE PurchaseOrder.PostProcessed = 0 ")
                stbSQL.AppendLine(" AND PurchaseOrder.OrderTypeID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", CLng(ePurchaseOrderType.StockTransfer), ReturnTypes.NumField1, False))
                ' Only orders where this synced line still has quantity outstanding qualify.
                stbSQL.AppendLine(" AND PurchaseOrderLine.QtyOrdered <> PurchaseOrderLine.QtyReceived ")
                stbSQL.AppendLine(" AND PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", CLng(ePurchaseOrderStatus.Entered), ReturnTypes.NumField1, False))
                stbSQL.AppendLine(" AND PurchaseOrderLine.GUID = '" & typSyncResult.GUID.ToString & "'")

                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)

                ' Query errors and empty results move on to the next GUID instead of ending the
                ' run.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Continue For
                    Case DBConnector.TrueFalseErrorType.True
                        Continue For
                End Select

                For Each drResults As DataRow In dtsResults.Tables(0).Rows
                    ' Each GUID is queried separately, so an order with several synced lines is
                    ' selected again on later lines until the committed flag update excludes it.
                    typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(drResults("PurchaseOrderID"), typConnection, True)

                    ' The order's lines are loaded before the adjustments are created.
                    clsPurchaseOrderLine.PopulatePurchaseOrderLines(typPurchaseOrder, typConnection, False)

                    ' Flag the order as receipted which will ensure that the InStockFlag on the warehouse stock
                    ' products is updated to true and also means an export record will be created when the 
                    ' Create Export method is run
                    typPurchaseOrder._IsReceipt = True

                    typConnection.dbcConnector.BeginTransaction()

                    ' UpdateDateTimeOffset is pushed forward one second here and back one second
                    ' in the final update. The net change to the column is zero, while the row is
                    ' still written twice inside the transaction.
                    blnSuccess = typConnection.dbcConnector.ExecTransaction("UPDATE PurchaseOrder SET UpdateDateTimeOffset = DATEADD(S, 1, UpdateDateTimeOffset) WHERE ID = " & typPurchaseOrder.ID)

                    LogData("***** PostProcessPurchaseOrderLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Calling CreateStockTransferAdjustTransactions...")

                    ' Each step runs only if the one before succeeded. The first failure rolls the
                    ' whole order back, leaving PostProcessed at 0, so a later sync of its lines
                    ' selects it again.
                    If blnSuccess Then blnSuccess = clsPurchaseOrderLine.CreateStockTransferAdjustTransactions(typPurchaseOrder, typConnection, False, False)

                    ' Setting the flag in the same transaction as the adjustments means they are
                    ' committed together or not at all.
                    If blnSuccess Then blnSuccess = typConnection.dbcConnector.ExecTransaction("UPDATE PurchaseOrder SET PostProcessed = " & DBConnector.YesNoType.Yes & ", UpdateDateTimeOffset = DATEADD(S, -1, UpdateDateTimeOffset) WHERE ID = " & typPurchaseOrder.ID)
                    If blnSuccess Then blnSuccess = typConnection.dbcConnector.CommitTransaction()

                    If blnSuccess = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                Next
            Next

            stbSQL.Clear()
            ' LocalLandedUnitCost is overwritten for transfer orders only and only where it
            ' differs from the sales line cost.
            stbSQL.AppendLine(" UPDATE PurchaseOrderLine SET LocalLandedUnitCost = SalesOrderLine.UnitCost ")
            stbSQL.AppendLine(" FROM PurchaseOrderLine ")
            stbSQL.AppendLine(" INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID ")
            ' The purchase order is joined to its sales order through SalesOrderID, and lines are
            ' matched by ProductID.
            stbSQL.AppendLine(" INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = PurchaseOrder.SalesOrderID AND SalesOrderLine.ProductID = PurchaseOrderLine.ProductID ")
            stbSQL.AppendLine(" INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = PurchaseOrderLine.GUID ")
            stbSQL.AppendLine(" WHERE PurchaseOrder.OrderTypeID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", CLng(ePurchaseOrderType.StockTransfer), ReturnTypes.NumField1, False))
            stbSQL.AppendLine(" AND PurchaseOrderLine.LocalLandedUnitCost <> SalesOrderLine.UnitCost ")
            blnSuccess = typConnection.dbcConnector.ExecSQL(stbSQL.ToString)

            stbSQL.Clear()
            ' Uses the purchase order's WarehouseID, not a line-level warehouse.
            stbSQL.AppendLine("SELECT DISTINCT PurchaseOrder.WarehouseID FROM PurchaseOrderLine INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = PurchaseOrderLine.GUID ")
            stbSQL.AppendLine(" INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID ")

            dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString())

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    For Each drResults As DataRow In dtsResults.Tables(0).Rows
                        ' The stored procedure runs once per distinct warehouse, with the ID
                        ' concatenated into the statement.
                        typConnection.dbcConnector.ExecSQL("EXEC CorrectWHOnOrderQuantities " & drResults("WarehouseID"))
                    Next
            End Select

            ' This value comes from the landed-cost UPDATE alone.
            Return blnSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the SQL stored in the SyncFixScripts rows whose GUIDs were synced. Each script is split
    ''' on the marker GO--RUNTOLINE, in any letter case, and its parts run in order inside one
    ''' transaction; the first failing part stops the script and rolls it back. LastExecuted is
    ''' stamped after each script, whether it committed or not.
    ''' </summary>
    Public Shared Function PostProcessSyncFixScripts(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            LogData("***** PostProcessSyncFixScripts (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            ' The scripts are joined to the synced GUIDs through the shared VALUES list.
            Dim strSQL As String = "SELECT ID, SQLStatement FROM SyncFixScripts"
            strSQL &= " INNER JOIN ("
            strSQL &= GetSQL_GUIDValues(lstProcessResults)
            strSQL &= ") AS RESULTS(GUID) ON RESULTS.GUID = SyncFixScripts.GUID "

            Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            If dtsResults.Tables(0).Rows.Count = 0 Then
                Return True ' Nothing to do
            End If

            Dim blnSuccess As Boolean
            ' BypassSafetyChecks is turned on before the first script; the Catch turns it off
            ' again if an exception escapes.
            typConnection.dbcConnector.BypassSafetyChecks = True
            For Each drResult As DataRow In dtsResults.Tables(0).Rows
                typConnection.dbcConnector.BeginTransaction()

                ' Loop through filter SQL in case we have multiple SQL statements
                For Each strLine In Regex.Split(drResult("SQLStatement").ToString, "GO--RUNTOLINE", RegexOptions.IgnoreCase)
                    ' Example: "UPDATE A ... GO--RUNTOLINE UPDATE B ..." runs as two statements,
                    ' while text without the marker runs as one. The marker holds no
                    ' regular-expression special characters, so it matches literally.
                    strSQL = strLine
                    LogData("***** PostProcessSyncFixScripts (" & Threading.Thread.CurrentThread.ManagedThreadId & "): sSQL: " & strSQL)
                    blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If blnSuccess = False Then
                        Exit For
                    End If
                Next
                ' The commit happens only when every part succeeded.
                If blnSuccess Then
                    blnSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                If blnSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                typConnection.dbcConnector.BypassSafetyChecks = False

                ' The stamp is written with ExecSQL, outside the script's transaction, after the
                ' commit or rollback.
                typConnection.dbcConnector.ExecSQL("UPDATE SyncFixScripts SET LastExecuted = " & typConnection.dbcConnector.Date2SQL(Now()) & " WHERE ID = " & drResult("ID"))

            Next


            Return True
        Catch ex As Exception
            ' The flag is reset before the error is reported, so it does not stay on after a
            ' failure.
            typConnection.dbcConnector.BypassSafetyChecks = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' For each synced receipt header, finds a debtor transaction of type Receipt for the header's
    ''' customer and this receipt, then passes both IDs to PostProcessCashReceipt. Returns False
    ''' only on a query error or an exception.
    ''' </summary>
    Public Shared Function PostProcessCashReceiptHeader(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Dim stbSQL As New System.Text.StringBuilder
            Dim dtsResults As DataSet
            Dim blnSuccess As Boolean = True

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            For Each typSyncResult In lstProcessResults
                stbSQL.Clear()
                stbSQL.AppendLine("SELECT FMS_CashReceiptsHeader.ID ")
                ' FirstTransID is NULL when no Receipt transaction with this receipt as payment
                ' reference exists for the customer.
                stbSQL.AppendLine(", (SELECT TOP 1 DebtorTrans.ID FROM FMS_DebtorTransaction AS DebtorTrans WHERE DebtorID = FMS_CashReceiptsHeader.CustomerID ")
                stbSQL.AppendLine(" AND DebtorTrans.TransactionTypeID = " & clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", CLng(eDebtorTransactionRecordType.Receipt), ReturnTypes.NumField1, False))
                stbSQL.AppendLine(" AND DebtorTrans.PaymentReferenceID = FMS_CashReceiptsHeader.ID ")
                stbSQL.AppendLine(") AS FirstTransID ")
                stbSQL.AppendLine("FROM FMS_CashReceiptsHeader ")
                stbSQL.AppendLine("WHERE FMS_CashReceiptsHeader.GUID = '" & typSyncResult.GUID.ToString & "'")

                LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL " & stbSQL.ToString.Replace(vbNewLine, " "))
                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False

                End Select

                LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): dtsResults.Tables(0).Rows: " & dtsResults.Tables(0).Rows.Count)

                For Each drResults As DataRow In dtsResults.Tables(0).Rows
                    LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Into PostProcessCashReceipt, FirstTransID: " & Val(drResults("FirstTransID").ToString))
                    ' Val turns a NULL FirstTransID, which is empty text, into 0, and
                    ' PostProcessCashReceipt treats 0 as not yet posted.
                    PostProcessCashReceipt(typConnection, CLng(drResults("ID")), CLng(Val(drResults("FirstTransID").ToString)))
                Next
            Next

            Return blnSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts one cash receipt to the debtor ledger. Line amounts and discounts are summed per
    ''' debtor, and the total distributed must equal TotalAmount. The posting SQL holds the receipt
    ''' update and the monthly and yearly movements for each debtor. It runs in one transaction and
    ''' is wrapped in IF NOT EXISTS, so the database itself skips it when a Receipt transaction
    ''' already exists.
    ''' </summary>
    Private Shared Function PostProcessCashReceipt(ByVal typConnection As clsConnectionVars, ByVal lCashReceiptsHeaderID As Long, ByVal lFirstTransID As Long) As Boolean
        Try
            Dim stbSQL As New System.Text.StringBuilder
            Dim typCashReceipt As cls_FMS_CashReceiptsHeader
            Dim blnSuccess As Boolean = True
            Dim datMonthlyMovement As cls_DebtorMonthlyMovement
            Dim datYearlyMovement As cls_YearlyMovement
            Dim blnFirstRecord As Boolean = True
            Dim lDebtorID As Long
            Dim strPrevSQL As String = ""
            Dim decTotalDistribAmount As Decimal

            typCashReceipt = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptsHeaderID, typConnection)

            decTotalDistribAmount = 0

            ' Only post the DCT record if the brought forward record does not exist
            If typCashReceipt.FolioNo = "" And lFirstTransID = 0 Then
                ' Reached only when FolioNo is empty and lFirstTransID is 0; And does not
                ' short-circuit. Otherwise the method returns True without doing anything.
                PopulateReceiptLines(typCashReceipt, typConnection)

                For Each typCashReceiptLines In typCashReceipt.Details
                    ' A line with no debtor (ID 0) is credited to the header's customer.
                    lDebtorID = typCashReceiptLines._DebtorID

                    If lDebtorID = 0 Then
                        lDebtorID = typCashReceipt.CustomerID
                    End If

                    ' Example: lines of 100 for debtor 7 and 50 for debtor 0 on a receipt for
                    ' customer 5, plus unallocated cash 20, give 100 for debtor 7 and 70 for
                    ' debtor 5. decTotalDistribAmount is then 170.
                    typCashReceipt._DebtorReceiptAmount(lDebtorID) += typCashReceiptLines.AmountPaid
                    typCashReceipt._DebtorDiscountAmount(lDebtorID) += typCashReceiptLines.DiscountAllowed

                    ' Discounts are kept per debtor but do not count toward the total compared
                    ' with TotalAmount.
                    decTotalDistribAmount += typCashReceiptLines.AmountPaid
                Next

                ' Shift any unallocated cash to the headers CustomerID
                ' (post asp 4.52) NB: This will now remain within the lines if a CustomerID is populated
                typCashReceipt._DebtorReceiptAmount(typCashReceipt.CustomerID) += typCashReceipt.UnAllocatedCash
                ' Unallocated cash and discount are credited to the header's customer.
                typCashReceipt._DebtorDiscountAmount(typCashReceipt.CustomerID) += typCashReceipt.UnAllocatedDiscount

                decTotalDistribAmount += typCashReceipt.UnAllocatedCash

                LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): decTotalDistribAmount = typCashReceipt.TotalAmount: " & (decTotalDistribAmount = typCashReceipt.TotalAmount).ToString)

                ' The comparison is an exact Decimal match. A difference returns True without
                ' posting.
                If decTotalDistribAmount <> typCashReceipt.TotalAmount Then
                    Return True
                End If


                LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): BeginTran")
                ' Start DB Transaction
                typConnection.dbcConnector.BeginTransaction()

                stbSQL.Clear()


                ' The whole batch is wrapped in IF NOT EXISTS ... BEGIN ... END, so if a Receipt
                ' transaction for this customer and receipt already exists, the database skips
                ' every statement inside.
                stbSQL.AppendLine("IF NOT EXISTS(SELECT ID FROM FMS_DebtorTransaction WHERE DebtorID = " & typCashReceipt.CustomerID)
                stbSQL.AppendLine(" AND TransactionTypeID = " & clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", CLng(eDebtorTransactionRecordType.Receipt), ReturnTypes.NumField1, False))
                stbSQL.AppendLine(" AND PaymentReferenceID = " & typCashReceipt.ID & ")")
                stbSQL.AppendLine("BEGIN")

                ' An empty string from GetSQL_UpdateCashReceipt marks failure, and the movement
                ' statements are then not added.
                strPrevSQL = clsCashReceipt.GetSQL_UpdateCashReceipt(typCashReceipt, True, typCashReceipt.GLPeriodID, typConnection, True)

                If strPrevSQL = "" Then blnSuccess = False

                If blnSuccess = True Then
                    stbSQL.Append(strPrevSQL)

                    blnFirstRecord = True

                    ' One monthly and one yearly movement are built per debtor key, with the
                    ' amount multiplied by -1, in the receipt's GL period and currency. Example:
                    ' amounts {7: 100, 5: 70} give movements of -100 and -70.
                    For Each lDebtorID In typCashReceipt._DebtorReceiptAmount.Keys
                        datMonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(lDebtorID, typCashReceipt.GLPeriodID, Val(typCashReceipt._DebtorReceiptAmount(lDebtorID)) * -1, eDebtorUpdateMovementTypes.Receipts, typConnection, typCashReceipt.CurrencyID)
                        datYearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(lDebtorID, typCashReceipt.GLPeriodID, Val(typCashReceipt._DebtorReceiptAmount(lDebtorID)) * -1, eDebtorUpdateMovementTypes.Receipts, typConnection, typCashReceipt.CurrencyID)

                        stbSQL.AppendLine(clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(datMonthlyMovement, typConnection))
                        ' blnFirstRecord is True only for the first debtor's yearly statement.
                        stbSQL.AppendLine(clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(datYearlyMovement, blnFirstRecord, typConnection))

                        blnFirstRecord = False
                    Next
                End If

                stbSQL.AppendLine("END")

                LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL.ToString: " & stbSQL.ToString.Replace(vbNewLine, " <br/> "))
                ' The batch's own execution result decides between commit and rollback.
                blnSuccess = typConnection.dbcConnector.ExecTransaction(stbSQL.ToString)

                ' Commit transaction if success or rollback if failed
                If blnSuccess = True Then
                    blnSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): CommitTran")

                If blnSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If
            Return blnSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like the header version but starts from synced receipt lines. Each line GUID is
    ''' resolved to its header and that header's Receipt transaction, then PostProcessCashReceipt
    ''' runs for the header. Returns the result of the last PostProcessCashReceipt call, or True
    ''' when none ran.
    ''' </summary>
    Public Shared Function PostProcessCashReceiptLines(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Dim stbSQL As New System.Text.StringBuilder
            Dim dtsResults As DataSet
            Dim blnSuccess As Boolean = True


            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            For Each typSyncResult In lstProcessResults
                stbSQL.Clear()
                ' Each GUID is queried separately, so a header with several synced lines is passed
                ' on once per line. After the first posting, FirstTransID is non-zero and the IF
                ' NOT EXISTS guard is false, so no repeat posting happens.
                stbSQL.AppendLine("SELECT DISTINCT FMS_CashReceiptsLines.CashReceiptsHeaderID ")
                stbSQL.AppendLine(", (SELECT TOP 1 DebtorTrans.ID FROM FMS_DebtorTransaction AS DebtorTrans WHERE DebtorID = FMS_CashReceiptsHeader.CustomerID ")
                stbSQL.AppendLine(" AND DebtorTrans.TransactionTypeID = " & clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", CLng(eDebtorTransactionRecordType.Receipt), ReturnTypes.NumField1, False))
                stbSQL.AppendLine(" AND DebtorTrans.PaymentReferenceID = FMS_CashReceiptsHeader.ID ")
                stbSQL.AppendLine(") AS FirstTransID ")
                stbSQL.AppendLine(" FROM FMS_CashReceiptsLines ")
                stbSQL.AppendLine(" INNER JOIN FMS_CashReceiptsHeader ON FMS_CashReceiptsHeader.ID = FMS_CashReceiptsLines.CashReceiptsHeaderID ")
                stbSQL.AppendLine(" WHERE FMS_CashReceiptsLines.GUID = '" & typSyncResult.GUID.ToString & "'")

                LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL " & stbSQL.ToString.Replace(vbNewLine, " <br/> "))
                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False

                End Select

                LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): dtsResults.Tables(0).Rows: " & dtsResults.Tables(0).Rows.Count)

                For Each drResults As DataRow In dtsResults.Tables(0).Rows
                    LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Into PostProcessCashReceipt, FirstTransID: " & Val(drResults("FirstTransID").ToString))
                    ' Each call overwrites blnSuccess, so only the last call's result is returned.
                    blnSuccess = PostProcessCashReceipt(typConnection, CLng(drResults("CashReceiptsHeaderID")), CLng(Val(drResults("FirstTransID").ToString)))
                Next
            Next

            Return blnSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the receipt's lines into Details. Each line gets the newest debtor transaction with
    ''' its document type and reference dated on or before the receipt date, ordered by newest
    ''' RecordDate then highest ID. Lines with no such transaction fall back to the header's
    ''' customer, the current date for due and original dates, and zero amounts.
    ''' </summary>
    Private Shared Sub PopulateReceiptLines(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, ByVal typConnection As clsConnectionVars)
        Try
            Dim dtsResults As DataSet
            Dim stbSQL As New System.Text.StringBuilder
            Dim typCashReceiptLine As cls_FMS_CashReceiptsLines
            Dim drRow As DataRow

            stbSQL.AppendLine(" SELECT FMS_CashReceiptsLines.* ")
            ' ISNULL keeps every joined column non-null, so the direct assignments below never
            ' receive DBNull.
            stbSQL.AppendLine(", ISNULL(DebtorTrans.DueDate, GetDate()) AS DueDate ")
            stbSQL.AppendLine(", ISNULL(DebtorTrans.DebtorID, " & typCashReceipt.CustomerID & ") AS DebtorID ")
            stbSQL.AppendLine(", ISNULL(DebtorTrans.OriginalAmount, 0) AS OriginalAmount ")
            stbSQL.AppendLine(", ISNULL(DebtorTrans.OriginalDate, GetDate()) AS OriginalDate ")
            stbSQL.AppendLine(", ISNULL(DebtorTrans.ClosingBalanceAmount, 0) AS OutstandingBalance ")
            stbSQL.AppendLine(" FROM [FMS_CashReceiptsLines] ")
            ' OUTER APPLY keeps lines that have no matching debtor transaction and yields nulls
            ' for them.
            stbSQL.AppendLine(" OUTER APPLY (SELECT TOP 1 DebtorTrans.DueDate, DebtorTrans.DebtorID, DebtorTrans.ClosingBalanceAmount, DebtorTrans.OriginalAmount, DebtorTrans.OriginalDate ")
            stbSQL.AppendLine("FROM FMS_DebtorTransaction AS DebtorTrans WHERE DebtorTrans.DocumentTypeID = FMS_CashReceiptsLines.DocRefTypeID")
            stbSQL.AppendLine(" AND DebtorTrans.DocumentReferenceID = [FMS_CashReceiptsLines].DocRefID AND RecordDate <= " & typConnection.dbcConnector.Date2SQL(typCashReceipt.ReceiptDate))
            stbSQL.AppendLine(" ORDER BY RecordDate DESC, ID DESC")
            stbSQL.AppendLine(" ) AS DebtorTrans ")
            stbSQL.AppendLine("where CashReceiptsHeaderID  = " & typCashReceipt.ID)

            dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
            End Select

            ' ReDim to Count - 1 sizes Details to exactly the row count; with no rows it becomes a
            ' zero-length array.
            ReDim typCashReceipt.Details(dtsResults.Tables(0).Rows.Count - 1)

            For intCount As Integer = 0 To dtsResults.Tables(0).Rows.Count - 1
                drRow = dtsResults.Tables(0).Rows(intCount)
                typCashReceiptLine = clsCashReceiptsLines.Populate_FMS_CashReceiptsLines(dtsResults, typConnection, intCount)

                ' Values are assigned straight from the row with implicit conversion.
                typCashReceiptLine._DebtorID = drRow("DebtorID")
                typCashReceiptLine._OriginalAmount = drRow("OriginalAmount")
                typCashReceiptLine._OriginalDate = drRow("OriginalDate")
                typCashReceiptLine._DueDate = drRow("DueDate")
                typCashReceiptLine._OpeningBalance = drRow("OutstandingBalance")
                ' Example: an outstanding balance of 500, 300 paid and a 20 discount give a
                ' closing balance of 180.
                typCashReceiptLine._ClosingBalance = typCashReceiptLine._OpeningBalance - typCashReceiptLine.AmountPaid - typCashReceiptLine.DiscountAllowed

                typCashReceipt.Details(intCount) = typCashReceiptLine
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Handles each synced journal already marked JournalUpdated. A journal with no first debtor
    ''' transaction is set to Entered status and posted through UpdateJournal. A failed post makes
    ''' the result False, but the loop continues; a query error returns False at once.
    ''' </summary>
    Public Shared Function PostProcessDebtorJournal(ByVal typConnection As clsConnectionVars, ByVal typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, ByVal lstProcessResults As List(Of icsSync.cls_Sync.SyncResult)) As Boolean
        Try
            Dim stbSQL As New System.Text.StringBuilder
            Dim dtsResults As DataSet
            Dim blnSuccess As Boolean = True
            Dim typJournal As cls_FMS_DebtorJournal
            ' One journal updater is created per call and shared by every journal posted in it.
            Dim clsSyncPostJournal As New clsDebtorJournalUpdate(typConnection)

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then
                Return True
            End If

            For Each typSyncResult In lstProcessResults
                stbSQL.Clear()
                stbSQL.AppendLine("SELECT FMS_DebtorJournal.* ")
                ' For a journal tied to an invoice, FirstTransID is a Debtor_Invoice transaction
                ' that references that invoice with this journal as payment. Otherwise it is a
                ' Debtor_Journal transaction that references the journal itself.
                stbSQL.AppendLine(", (SELECT TOP 1 ID FROM FMS_DebtorTransaction AS DebtorTrans WHERE ")
                stbSQL.AppendLine("(FMS_DebtorJournal.InvoiceID > 0 AND DebtorTrans.DocumentReferenceID = FMS_DebtorJournal.InvoiceID AND DebtorTrans.PaymentReferenceID = FMS_DebtorJournal.ID")
                stbSQL.AppendLine(" AND DebtorTrans.DocumentTypeID = " & clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", CLng(eDocumentReferenceType.Debtor_Invoice), ReturnTypes.NumField1, False) & ")")
                stbSQL.AppendLine(" OR (FMS_DebtorJournal.InvoiceID = 0 AND DebtorTrans.DocumentReferenceID = FMS_DebtorJournal.ID ")
                stbSQL.AppendLine(" AND DebtorTrans.DocumentTypeID = " & clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", CLng(eDocumentReferenceType.Debtor_Journal), ReturnTypes.NumField1, False) & ")")
                stbSQL.AppendLine(") AS FirstTransID ")
                stbSQL.AppendLine("FROM FMS_DebtorJournal ")
                ' Only journals already marked updated are selected.
                stbSQL.AppendLine(" WHERE FMS_DebtorJournal.JournalUpdated = " & DBConnector.YesNoType.Yes)
                stbSQL.AppendLine(" AND FMS_DebtorJournal.GUID = '" & typSyncResult.GUID.ToString & "'")

                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)

                If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = DBConnector.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

                For intCount As Integer = 0 To dtsResults.Tables(0).Rows.Count - 1
                    ' Val of the text of a NULL FirstTransID gives 0, which selects journals not
                    ' yet posted.
                    If Val(dtsResults.Tables(0).Rows(intCount)("FirstTransID").ToString) = 0 Then
                        ' Only post journal if the first trans does not exist

                        typJournal = clsDebtorJournal.Populate_FMS_DebtorJournal(dtsResults, typConnection, intCount)

                        ' The status comes from the JOURNAL_STATUS parameter for Entered.
                        typJournal.StatusID = clsParamVar.GetID(typConnection, "JOURNAL_STATUS", CLng(eJournalStatus.Entered), ReturnTypes.NumField1, False)
                        If clsSyncPostJournal.UpdateJournal(typJournal.ID, False, typJournal, False) = False Then
                            blnSuccess = False
                        End If
                    End If
                Next
            Next

            Return blnSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region
#End Region

#Region "Class Mapping"

    ''' <summary>
    ''' Maps one row of the plain GetSQL_SyncConfig query, which has no joined direction or
    ''' warehouse columns, to a cls_SyncConfig. An empty data set returns the new, unfilled object,
    ''' and an Error result is reported before the same object is returned. Date columns are
    ''' converted with DateTimeOffset.Parse.
    ''' </summary>
    Public Shared Function Populate_SyncConfig(ByVal dsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_SyncConfig
        Dim typSyncConfig As New cls_SyncConfig

        Try
            With typConnection.dbcConnector
                ' Only False, meaning data is present, fills the object.
                Select Case .DatasetIsEmpty(dsDataset)
                    Case DBConnector.TrueFalseErrorType.False

                        With dsDataset.Tables(0).Rows(iRow)
                            typSyncConfig.ID = CLng(.Item("ID"))
                            typSyncConfig.FullClassName = .Item("ClassName").ToString()
                            typSyncConfig.SyncDirectionParamID = CInt(.Item("SyncDirectionParamID"))
                            typSyncConfig.SyncRequestDateTime = DateTimeOffset.Parse(.Item("SyncRequestDateTime"))
                            typSyncConfig.LastUpdated = DateTimeOffset.Parse(.Item("LastUpdated"))
                            typSyncConfig.LastGetSyncDateTime = DateTimeOffset.Parse(.Item("LastGetSyncDateTime"))
                            typSyncConfig.LastGetSyncGUID = If(IsDBNull(.Item("LastGetSyncGUID")), Guid.Empty, Guid.Parse(.Item("LastGetSyncGUID").ToString()))
                            typSyncConfig.LastPostSyncDateTime = DateTimeOffset.Parse(.Item("LastPostSyncDateTime"))
                            typSyncConfig.LastPostSyncGUID = If(IsDBNull(.Item("LastPostSyncGUID")), Guid.Empty, Guid.Parse(.Item("LastPostSyncGUID").ToString()))
                            typSyncConfig.Active = CBool(.Item("Active"))
                            typSyncConfig.GUID = If(IsDBNull(.Item("GUID")), Guid.Empty, Guid.Parse(.Item("GUID").ToString()))
                            typSyncConfig.ChunkSizeGET = CInt(.Item("ChunkSizeGET"))
                            typSyncConfig.ChunkSizePOST = CInt(.Item("ChunkSizePOST"))
                            typSyncConfig.WarehouseId = CLng(.Item("WarehouseId"))
                            typSyncConfig.UpdateDateTimeOffset = DateTimeOffset.Parse(.Item("UpdateDateTimeOffset"))
                            typSyncConfig.SyncInterval = CDec(.Item("SyncInterval"))
                            typSyncConfig.SyncStatus = CType(.Item("SyncStatus"), SyncStatus)
                        End With

                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSyncConfig
    End Function

    ''' <summary>
    ''' Executes the UPDATE built by GetSQL_Update_SyncConfig. On failure it reports the connector's
    ''' stored error and then clears it. Returns False on failure or exception.
    ''' </summary>
    Public Shared Function UpdateSyncConfig(ByVal typSyncConfig As cls_SyncConfig, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateSyncConfig = False
        Dim strSQL As String
        Try

            strSQL = GetSQL_Update_SyncConfig(typSyncConfig, typConnection)

            UpdateSyncConfig = typConnection.dbcConnector.ExecSQL(strSQL)

            If UpdateSyncConfig = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Executes the guarded INSERT built by GetSQL_Insert_SyncConfig. The statement is skipped
    ''' inside the database when the GUID already exists, so a successful call does not by itself
    ''' show that a row was added.
    ''' </summary>
    Public Shared Function InsertSyncConfig(ByVal typSyncConfig As cls_SyncConfig, ByVal typConnection As clsConnectionVars) As Boolean

        InsertSyncConfig = False
        Dim strSQL As String
        Try
            strSQL = GetSQL_Insert_SyncConfig(typSyncConfig, typConnection)
            InsertSyncConfig = typConnection.dbcConnector.ExecSQL(strSQL)
            If InsertSyncConfig Then
                ' The connector's identity value replaces the object's ID, and UpdateSyncConfigs
                ' copies it back into its row.
                typSyncConfig.ID = typConnection.dbcConnector.Identity()
            End If
            If InsertSyncConfig = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT guarded by IF NOT EXISTS on GUID, so repeating it for the same GUID adds
    ''' nothing. UpdateDateTimeOffset is set on the server with SYSDATETIMEOFFSET(). Returns an
    ''' empty string, after reporting, when FullClassName is empty or building fails.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SyncConfig(ByVal typSyncConfig As cls_SyncConfig, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typSyncConfig
                If .FullClassName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ClassName] cannot be empty.", MsgBoxStyle.Critical)
                    GetSQL_Insert_SyncConfig = strSQL
                    Exit Function
                End If

                ' The GUID is concatenated inside quotes; the other text values go through
                ' Str2SQL.
                strSQL &= " IF NOT EXISTS(SELECT ID FROM SyncConfig WHERE GUID = '" & .GUID.ToString() & "')"
                strSQL &= " BEGIN "
                strSQL &= " INSERT INTO [SyncConfig] "
                strSQL &= " ( "
                strSQL &= "  [ClassName] "
                strSQL &= ", [SyncDirectionParamID] "
                strSQL &= ", [SyncRequestDateTime] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [LastGetSyncDateTime] "
                strSQL &= ", [LastGetSyncGUID] "
                strSQL &= ", [LastPostSyncDateTime] "
                strSQL &= ", [LastPostSyncGUID] "
                strSQL &= ", [Active] "
                strSQL &= ", [GUID] "
                strSQL &= ", [ChunkSizeGET] "
                strSQL &= ", [ChunkSizePOST] "
                strSQL &= ", [WarehouseId] "
                strSQL &= ", [UpdateDateTimeOffset] "
                strSQL &= ", [SyncInterval] "
                strSQL &= ", [SyncStatus] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.FullClassName)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(CStr(.SyncDirectionParamID))
                ' Times are written as invariant text in the pattern yyyy-MM-dd HH:mm:ss zzz, so
                ' fractions of a second are dropped and the offset is kept, for example ending in
                ' +10:00.
                strSQL &= ", '" & .SyncRequestDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQL &= ", '" & .LastUpdated.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQL &= ", '" & .LastGetSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString())
                strSQL &= ", '" & .LastPostSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString())
                ' Concatenation turns the Boolean into "True" or "False", which SQL Server casts
                ' to BIT and then to INT.
                strSQL &= ", CAST(CAST('" & typSyncConfig.Active & "' AS BIT) AS INT)"
                strSQL &= ", '" & .GUID.ToString() & "'"
                strSQL &= ", " & .ChunkSizeGET
                strSQL &= ", " & .ChunkSizePOST
                strSQL &= ", " & .WarehouseId
                strSQL &= ", SYSDATETIMEOFFSET()"
                strSQL &= ", " & .SyncInterval
                ' Concatenating the enum writes its numeric value.
                strSQL &= ", " & .SyncStatus

                strSQL &= " ) "
                strSQL &= " END "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        GetSQL_Insert_SyncConfig = strSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE by ID that rewrites every column, including ClassName and GUID. LastUpdated
    ''' is set on the server, so the object's LastUpdated is not written, and UpdateDateTimeOffset
    ''' is not touched. The rules for an empty class name and for failure match the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_SyncConfig(ByVal typSyncConfig As cls_SyncConfig, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typSyncConfig
                If .FullClassName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ClassName] cannot be empty.", MsgBoxStyle.Critical)
                    GetSQL_Update_SyncConfig = strSQL
                    Exit Function
                End If

                strSQL = " UPDATE [SyncConfig] "
                strSQL &= " SET "
                strSQL &= "  [ClassName] = " & typConnection.dbcConnector.Str2SQL(.FullClassName)
                strSQL &= ", [SyncDirectionParamID] = " & typConnection.dbcConnector.Str2SQL(CStr(.SyncDirectionParamID))
                strSQL &= ", [SyncRequestDateTime] = '" & .SyncRequestDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                ' The server time replaces LastUpdated on every update.
                strSQL &= ", [LastUpdated] = SYSDATETIMEOFFSET()"
                strSQL &= ", [LastGetSyncDateTime] = '" & typSyncConfig.LastGetSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQL &= ", [LastGetSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString())
                strSQL &= ", [LastPostSyncDateTime] = '" & typSyncConfig.LastPostSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQL &= ", [LastPostSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString())
                ' IIf returns 1 or 0, and concatenation writes it as a digit.
                strSQL &= ", [Active] = " & IIf(typSyncConfig.Active, 1, 0)
                ' GUID is rewritten too, so a changed GUID in the object replaces the stored one.
                strSQL &= ", [GUID] = " & typConnection.dbcConnector.Str2SQL(.GUID.ToString())
                strSQL &= ", [ChunkSizeGET] = " & .ChunkSizeGET
                strSQL &= ", [ChunkSizePOST] = " & .ChunkSizePOST
                strSQL &= ", [WarehouseId] = " & .WarehouseId
                strSQL &= ", [SyncInterval] = " & .SyncInterval
                strSQL &= ", [SyncStatus] = " & .SyncStatus
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= typSyncConfig.ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        GetSQL_Update_SyncConfig = strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE by ID only.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SyncConfig(ByVal typSyncConfig As cls_SyncConfig, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [SyncConfig] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typSyncConfig.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        GetSQL_Delete_SyncConfig = strSQL
    End Function


    ''' <summary>
    ''' Base SELECT over SyncConfig's own columns. sCondition is appended as given, so it must start
    ''' with a space and its own WHERE, as callers pass " WHERE [ID] = ...".
    ''' </summary>
    Public Shared Function GetSQL_SyncConfig(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [ClassName] "
            strSQL &= ", [SyncDirectionParamID] "
            strSQL &= ", [SyncRequestDateTime] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [LastGetSyncDateTime] "
            strSQL &= ", [LastGetSyncGUID] "
            strSQL &= ", [LastPostSyncDateTime] "
            strSQL &= ", [LastPostSyncGUID] "
            strSQL &= ", [Active] "
            strSQL &= ", [GUID] "
            strSQL &= ", [ChunkSizeGET] "
            strSQL &= ", [ChunkSizePOST] "
            strSQL &= ", [WarehouseId] "
            strSQL &= ", [UpdateDateTimeOffset] "
            strSQL &= ", [SyncInterval] "
            strSQL &= ", [SyncStatus] "
            strSQL &= " FROM [SyncConfig] "
            ' Without a condition every SyncConfig row is returned.
            strSQL &= sCondition


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        GetSQL_SyncConfig = strSQL

    End Function

    ''' <summary>
    ''' Joins in the direction Param row (Description as SyncDirection, TextField1 and TextField2 as
    ''' Source and Destination, FlagField1 as BothWayFlag) and the warehouse code. The GUID filter
    ''' uses COALESCE.
    ''' </summary>
    Public Shared Function GetSQL_SyncConfigExtra(ByVal typConnection As clsConnectionVars, Optional syncConfigGUID As String = "") As String

        Dim strSQL As String = ""

        Try
            ' A GUID string equal to Guid.Empty.ToString is treated the same as no GUID.
            If syncConfigGUID = System.Guid.Empty.ToString Then
                syncConfigGUID = ""
            End If

            strSQL = "SELECT "
            strSQL &= "  SyncConfig.[ID] "
            strSQL &= ", SyncConfig.[ClassName] "
            strSQL &= ", SyncConfig.[SyncDirectionParamID] "
            strSQL &= ", Param.Description AS SyncDirection"
            strSQL &= ", SyncConfig.[LastUpdated] "
            strSQL &= ", SyncConfig.[LastGetSyncDateTime] "
            strSQL &= ", SyncConfig.[LastPostSyncDateTime] "
            strSQL &= ", SyncConfig.[Active] "
            strSQL &= ", SyncConfig.[ChunkSizeGET] "
            strSQL &= ", SyncConfig.[ChunkSizePOST] "
            strSQL &= ", SyncConfig.[SyncRequestDateTime] "
            strSQL &= ", SyncConfig.[LastGetSyncGUID] "
            strSQL &= ", SyncConfig.[LastPostSyncGUID] "
            strSQL &= ", SyncConfig.[WarehouseId] "
            strSQL &= ", [WMS_Warehouse].[Code] AS WarehouseCode"
            strSQL &= ", SyncConfig.[GUID] "
            strSQL &= ", SyncConfig.[UpdateDateTimeOffset] "
            strSQL &= ", SyncConfig.[SyncInterval] "
            strSQL &= ", SyncConfig.[SyncStatus] "
            strSQL &= ", Param.TextField1 AS Source "
            strSQL &= ", Param.TextField2 AS Destination "
            ' A missing Param row or a null FlagField1 gives 0, so BothWayFlag is never null.
            strSQL &= ", CAST(CASE WHEN Param.FlagField1 IS NULL THEN 0 ELSE FlagField1 END AS BIT) AS BothWayFlag "
            strSQL &= " FROM [SyncConfig] "
            strSQL &= " LEFT JOIN Param "
            strSQL &= " ON SyncConfig.SyncDirectionParamID = Param.ID "
            strSQL &= " LEFT JOIN WMS_Warehouse "
            strSQL &= " ON SyncConfig.WarehouseID = WMS_Warehouse.ID "
            ' With a GUID the test is SyncConfig.GUID = COALESCE('g', SyncConfig.GUID), which
            ' matches only g. Without one it is COALESCE(NULL, SyncConfig.GUID), comparing each
            ' row's GUID with itself, which is true for every row whose GUID is not null.
            strSQL &= " WHERE SyncConfig.GUID = COALESCE(" & If(syncConfigGUID = "", "NULL,SyncConfig.GUID", typConnection.dbcConnector.Str2SQL(syncConfigGUID) & ",SyncConfig.GUID") & ")"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Same columns as the public overload, filtered by warehouse IDs resolved from the GUIDs.
    ''' </summary>
    Private Shared Function GetSQL_SyncConfigExtra(ByVal typConnection As clsConnectionVars, ByVal warehouseGUIDs As List(Of Guid)) As String

        Dim strSQL As String = ""
        Dim warehouseIds As String = String.Empty

        ' One clsWarehouse lookup per GUID; GUIDs with no warehouse are skipped. This loop runs
        ' outside the Try.
        For Each warehouseGUID In warehouseGUIDs
            Dim warehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouseForGUID(typConnection, warehouseGUID)
            If Not warehouse Is Nothing Then
                If warehouseIds <> String.Empty Then
                    warehouseIds &= ","
                End If
                warehouseIds &= warehouse.ID.ToString()
            End If
        Next

        Try

            strSQL = "SELECT "
            strSQL &= "  SyncConfig.[ID] "
            strSQL &= ", SyncConfig.[ClassName] "
            strSQL &= ", SyncConfig.[SyncDirectionParamID] "
            strSQL &= ", Param.Description AS SyncDirection"
            strSQL &= ", SyncConfig.[LastUpdated] "
            strSQL &= ", SyncConfig.[LastGetSyncDateTime] "
            strSQL &= ", SyncConfig.[LastPostSyncDateTime] "
            strSQL &= ", SyncConfig.[Active] "
            strSQL &= ", SyncConfig.[ChunkSizeGET] "
            strSQL &= ", SyncConfig.[ChunkSizePOST] "
            strSQL &= ", SyncConfig.[SyncRequestDateTime] "
            strSQL &= ", SyncConfig.[LastGetSyncGUID] "
            strSQL &= ", SyncConfig.[LastPostSyncGUID] "
            strSQL &= ", SyncConfig.[WarehouseId] "
            strSQL &= ", [WMS_Warehouse].[Code] AS WarehouseCode"
            strSQL &= ", SyncConfig.[GUID] "
            strSQL &= ", SyncConfig.[UpdateDateTimeOffset] "
            strSQL &= ", SyncConfig.[SyncInterval] "
            strSQL &= ", SyncConfig.[SyncStatus] "
            strSQL &= ", Param.TextField1 AS Source "
            strSQL &= ", Param.TextField2 AS Destination "
            strSQL &= ", CAST(CASE WHEN Param.FlagField1 IS NULL THEN 0 ELSE FlagField1 END AS BIT) AS BothWayFlag "
            strSQL &= " FROM [SyncConfig] "
            strSQL &= " LEFT JOIN Param "
            strSQL &= " ON SyncConfig.SyncDirectionParamID = Param.ID "
            strSQL &= " LEFT JOIN WMS_Warehouse "
            strSQL &= " ON SyncConfig.WarehouseID = WMS_Warehouse.ID "
            ' Example: GUIDs for warehouses 3 and 7 plus one unknown GUID give WHERE
            ' SyncConfig.WarehouseId IN (3,7).
            strSQL &= " WHERE SyncConfig.WarehouseId IN (" & warehouseIds & ")"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

#End Region

    ''' <summary>
    ''' Loads in two steps. The plain query resolves the ID to a GUID, and the GUID overload then
    ''' loads the fully built and validated configuration. When the ID is not found, the unfilled
    ''' object from Populate_SyncConfig is returned.
    ''' </summary>
    Public Shared Function GetSyncConfig(ByVal lSyncConfigID As Long, ByVal typConnection As clsConnectionVars) As cls_SyncConfig
        Dim typSyncConfig As New cls_SyncConfig

        Try

            typSyncConfig = Populate_SyncConfig(typConnection.dbcConnector.GetDataSet(GetSQL_SyncConfig(typConnection, " WHERE [ID] = " & lSyncConfigID)), typConnection)
            ' The second load replaces the mapped object completely, so only its GUID is used.
            If typSyncConfig.ID > 0 Then typSyncConfig = GetSyncConfig(typConnection, typSyncConfig.GUID.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSyncConfig
    End Function

    ''' <summary>
    ''' Returns True when a configuration other than the one with ID lExceptID has ClassName equal
    ''' to sCode. Passing the current row's ID keeps a row being edited from matching itself. The
    ''' check ignores WarehouseId, so the same class at another warehouse counts as existing.
    ''' </summary>
    Public Shared Function IsExist_SyncConfig(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim strSQL As String
        Dim dsDataset As DataSet
        Dim blnSuccess As Boolean = False

        Try

            ' sCode goes through Str2SQL, and lExceptID is concatenated as a number.
            strSQL = GetSQL_SyncConfig(typConnection, " WHERE [ClassName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' A query error is reported and returns False, the same value as "not found".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function

End Class
