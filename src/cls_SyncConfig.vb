Imports icsSync
Imports icsSync.cls_Sync
Imports System.Reflection
''' <summary>
''' Each instance describes how one class or Param group is synced: chunk sizes, direction, pre and
''' post processes, collected errors and timing of the last run.
''' </summary>
<Table("SyncConfig", IsSync:=True, SyncType:="lantaviaSync.clsSync")>
Public Class cls_SyncConfig
    Inherits cls_Sync

    ' Below event is fired alwasy when status changed.
    Public Event StatusChanged(sender As Object, e As SyncConfigStatusEventArgs)

#Region "Classes"
    Private _ID As Long
    <Field(Sync:=False)> Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("ID")
        End Set
    End Property

    Private _FullClassName As String = ""
    <Field(Sync:=False)> Public Property FullClassName As String
        Get
            Return _FullClassName
        End Get
        Set(value As String)
            _FullClassName = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("FullClassName")
        End Set
    End Property

    ''' <summary>
    ''' Full class names beginning with "Param." (any case) always map to "DBStructure". Otherwise
    ''' the text before the first dot is used, e.g. "DBStructure.cls_SyncConfig" gives
    ''' "DBStructure", and a name without a dot is returned whole.
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property AssemblyName As String
        Get
            ' If Class name starts with "Param." then the assembly name will be "DBStructure"
            If FullClassName.ToUpper.StartsWith("Param.".ToUpper) Then
                Return "DBStructure"
            Else
                If _FullClassName.Contains(".") Then
                    Dim values As String()
                    values = _FullClassName.Split(CChar("."))
                    ' Class name always follows the assembly name
                    Return values(0)
                Else
                    Return _FullClassName
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads SyncType from the class attributes, e.g. "lantaviaSync.cls_Sync" gives "lantaviaSync".
    ''' Returns "" when SyncType has no dot.
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property SyncTypeAssemblyName() As String
        Get
            If _SyncConfigClassAttributes IsNot Nothing AndAlso _SyncConfigClassAttributes.SyncType.contains(".") Then
                Dim values As String()
                values = _SyncConfigClassAttributes.SyncType.Split(CChar("."))
                ' Class name always follows the assembly name
                Return values(0)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the second dot-separated part only: "DBStructure.cls_SyncConfig" gives
    ''' "cls_SyncConfig", "Param.SYNC_DIRECTION" gives "SYNC_DIRECTION", and "A.B.C" gives "B".
    ''' </summary>
    <Field(Sync:=True)> Public ReadOnly Property ClassName As String
        Get
            If _FullClassName.Contains(".") Then
                Dim values As String()
                values = _FullClassName.Split(CChar("."))
                ' Class name always follows the assembly name
                Return values(1)
            Else
                Return _FullClassName
            End If
        End Get
    End Property

    Private _ChunkSizeGET As Integer
    <Field(Sync:=True)> Public Property ChunkSizeGET As Integer
        Get
            Return _ChunkSizeGET
        End Get
        Set(value As Integer)
            _ChunkSizeGET = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("ChunkSizeGET")
        End Set
    End Property

    Private _ChunkSizePOST As Integer
    <Field(Sync:=True)> Public Property ChunkSizePOST As Integer
        Get
            Return _ChunkSizePOST
        End Get
        Set(value As Integer)
            _ChunkSizePOST = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("ChunkSizePOST")
        End Set
    End Property

    ''' <summary>
    ''' Param configs always read the "Param" table. For classes whose name starts with "cls_" (any
    ''' case), the Name from the Table attribute is used, or an empty string while
    ''' SyncConfigClassAttributes is Nothing.
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property TableName As String
        Get
            Dim strTableName As String

            If SyncConfigType = DBStructure.SyncConfigType.Param Then
                ' If it is Param, all the syncs are done from Param table
                strTableName = "Param"
            Else
                ' else table name is the class name itself
                If ClassName.ToUpper.StartsWith("cls_".ToUpper) Then
                    Dim strClassName As String = String.Empty
                    If SyncConfigClassAttributes IsNot Nothing Then
                        strClassName = SyncConfigClassAttributes.Name
                    End If
                    strTableName = strClassName
                End If
            End If

            Return strTableName
        End Get
    End Property

    Private _SyncDirectionParamID As Integer
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM",
    DependantClass:="Param.SYNC_DIRECTION", IgnoreValidation:=True)>
    Public Property SyncDirectionParamID() As Integer
        Get
            Return _SyncDirectionParamID
        End Get
        Set(value As Integer)
            _SyncDirectionParamID = value

            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncDirectionParamID")
        End Set
    End Property

#End Region

#Region "Sync Properties"

    'Sync Properties -----
    Private _SyncDirectionText As String
    <Field(Sync:=False)> Public Property SyncDirectionText As String
        Get
            Return _SyncDirectionText
        End Get
        Set(value As String)
            _SyncDirectionText = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncDirectionText")
        End Set
    End Property

    Private _Source As String
    <Field(Sync:=False)> Public Property Source As String
        Get
            Return _Source
        End Get
        Set(value As String)
            _Source = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("Source")
        End Set
    End Property

    Private _Destination As String
    <Field(Sync:=False)> Public Property Destination As String
        Get
            Return _Destination
        End Get
        Set(value As String)
            _Destination = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("Destination")
        End Set
    End Property

    Private _BothWayFlag As Boolean
    <Field(Sync:=False)> Public Property BothWayFlag As Boolean
        Get
            Return _BothWayFlag
        End Get
        Set(value As Boolean)
            _BothWayFlag = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("BothWayFlag")
        End Set
    End Property

    ' When the sync last requested to execute the sync
    Private _SyncRequestDateTime As DateTimeOffset
    <Field(Sync:=False)> Public Property SyncRequestDateTime() As DateTimeOffset
        Get
            Return _SyncRequestDateTime
        End Get
        Set(value As DateTimeOffset)
            _SyncRequestDateTime = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncRequestDateTime")
        End Set
    End Property

    ' When the sync last completed
    Private _LastUpdated As DateTimeOffset
    <Field(Sync:=True)> Public Property LastUpdated() As DateTimeOffset
        Get
            Return _LastUpdated
        End Get
        Set(value As DateTimeOffset)
            _LastUpdated = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("LastUpdated")
        End Set
    End Property

    ' Config object that is to be synced.
    Private _SyncConfigObject As Object
    <Field(Sync:=False)> Public Property SyncConfigObject As Object
        Get
            Return _SyncConfigObject
        End Get
        Set(value As Object)
            _SyncConfigObject = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncConfigObject")
        End Set
    End Property

    ' Config object class method.
    Private _SyncConfigClassMethod As ISyncConfigMethod
    <Field(Sync:=False)> Public Property SyncConfigClassMethod As ISyncConfigMethod
        Get
            Return _SyncConfigClassMethod
        End Get
        Set(value As ISyncConfigMethod)
            _SyncConfigClassMethod = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncConfigClassMethod")
        End Set
    End Property

    ' Config object type.
    Private _SyncConfigObjectType As Type
    <Field(Sync:=False)> Public Property SyncConfigObjectType As Type
        Get
            Return _SyncConfigObjectType
        End Get
        Set(value As Type)
            _SyncConfigObjectType = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncConfigObjectType")
        End Set
    End Property

    ' Config object class attributes. Table/View defined in the definition is the attributes
    Private _SyncConfigClassAttributes As Table
    <Field(Sync:=False)> Public Property SyncConfigClassAttributes As Table
        Get
            Return _SyncConfigClassAttributes
        End Get
        Set(value As Table)
            _SyncConfigClassAttributes = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncConfigClassAttributes")
        End Set
    End Property

    ' Config sync status.
    <Field(Sync:=False)> Public ReadOnly Property SyncConfigStatus() As SyncConfigStatus
        Get
            ' Valid only while the error list is empty; any single error makes the whole config
            ' Error.
            If SyncConfigErrorCount = 0 Then
                Return DBStructure.SyncConfigStatus.Valid
            Else
                Return DBStructure.SyncConfigStatus.Error
            End If
        End Get
    End Property

    ' Sync Config process
    Private _SyncConfigProcesses As New List(Of cls_SyncConfigProcess)
    ''' <summary>
    ''' The setter reports the name "SyncConfigProcess", not the property name.
    ''' </summary>
    <Field(Sync:=False)> Public Property SyncConfigProcesses As List(Of cls_SyncConfigProcess)
        Get
            Return _SyncConfigProcesses
        End Get
        Set(value As List(Of cls_SyncConfigProcess))
            _SyncConfigProcesses = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncConfigProcess")
        End Set
    End Property

    ' Sync status.
    Private _SyncStatus As SyncStatus
    ''' <summary>
    ''' StatusChanged is raised on every assignment, even when the value is unchanged, and only
    ''' after PropertyChangedEventHandler has run.
    ''' </summary>
    <Field(Sync:=True)> Public Property SyncStatus As SyncStatus
        Set(value As SyncStatus)
            _SyncStatus = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncStatus")
            ' Firing an Event to give the class using this SyncConfig for updating Sync status cell at Grid
            RaiseEvent StatusChanged(Me, New SyncConfigStatusEventArgs() With {.Status = CType(value, SyncConfigStatus)})
        End Set
        Get
            Return _SyncStatus
        End Get
    End Property


    ' Sync results
    Private _SyncResults As New List(Of SyncResult)
    <Field(Sync:=False)> Public Property SyncResults As List(Of SyncResult)
        Get
            Return _SyncResults
        End Get
        Set(value As List(Of SyncResult))
            _SyncResults = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncResults")
        End Set
    End Property

    ''' <summary>
    ''' Each message is prefixed with a space, so a non-empty result starts with a space; an empty
    ''' result list gives String.Empty.
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property SyncMessage As String
        Get
            Dim strMessage As String = String.Empty
            If SyncResults.Count > 0 Then
                For Each result In SyncResults
                    strMessage = strMessage & " " & result.Message
                Next
            End If

            Return strMessage
        End Get
    End Property

    Private _SyncConfigClassFields As New List(Of ClassField)
    <Field(Sync:=False)> Public Property SyncConfigClassFields As List(Of ClassField)
        Get
            Return _SyncConfigClassFields
        End Get
        Set(value As List(Of ClassField))
            _SyncConfigClassFields = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncConfigClassFields")
        End Set
    End Property

    ' Sync status.
    Private _LastGetSyncDateTime As DateTimeOffset
    <Field(Sync:=False)> Public Property LastGetSyncDateTime() As DateTimeOffset
        Set(value As DateTimeOffset)
            _LastGetSyncDateTime = value

            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("LastGetSyncDateTime")
        End Set
        Get
            Return _LastGetSyncDateTime
        End Get
    End Property

    Private _LastPostSyncDateTime As DateTimeOffset
    <Field(Sync:=False)> Public Property LastPostSyncDateTime() As DateTimeOffset
        Set(value As DateTimeOffset)
            _LastPostSyncDateTime = value

            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("LastPostSyncDateTime")
        End Set
        Get
            Return _LastPostSyncDateTime
        End Get
    End Property

    ' To be used to get rows from cls_Sync table
    Private _LastGetSyncGUID As Nullable(Of Guid) = Guid.Empty
    ''' <summary>
    ''' The field starts as Guid.Empty and the setter only accepts a Guid, so .Value never sees an
    ''' empty Nullable and returns Guid.Empty until a value is assigned.
    ''' </summary>
    <Field(Sync:=False)> Public Property LastGetSyncGUID() As Guid
        Set(value As Guid)
            _LastGetSyncGUID = value

            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("LastGetSyncGUID")
        End Set
        Get
            ' The reason we return the Nullable guid value is that
            ' if no GUID has been set, it's value will be nothing, but
            ' It cannot be compared with Nothing. Nullable.Value is needed.
            Return _LastGetSyncGUID.Value
        End Get
    End Property

    ' To be used to get rows from cls_Sync table
    Private _LastPostSyncGUID As Nullable(Of Guid) = Guid.Empty
    ''' <summary>
    ''' Same rule as LastGetSyncGUID: Guid.Empty until assigned, never an empty Nullable.
    ''' </summary>
    <Field(Sync:=False)> Public Property LastPostSyncGUID() As Guid
        Set(value As Guid)
            _LastPostSyncGUID = value

            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("LastPostSyncGUID")
        End Set
        Get
            ' The reason we return the Nullable guid value is that
            ' if no GUID has been set, it's value will be nothing, but
            ' It cannot be compared with Nothing. Nullable.Value is needed.
            Return _LastPostSyncGUID.Value
        End Get
    End Property

    'Sync Properties End



#End Region

#Region "Enum Description"

    <Field(Sync:=False)> Public ReadOnly Property SyncConfigStatusDescription() As String
        Get
            Return GetEnumDescription(SyncConfigStatus)
        End Get
    End Property

    <Field(Sync:=False)> Public ReadOnly Property SyncStatusDescription() As String
        Get
            Return GetEnumDescription(SyncStatus)
        End Get
    End Property

    ''' <summary>
    ''' The "PARAM." prefix is matched ignoring case, the same test used by AssemblyName and
    ''' SyncClassType.
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property SyncConfigType As SyncConfigType
        Get
            Dim strParamPrefix = "PARAM."

            If FullClassName.ToUpper.StartsWith(strParamPrefix.ToUpper) Then
                Return DBStructure.SyncConfigType.Param
            Else
                Return DBStructure.SyncConfigType.Class
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every Param config is handled by the single type name "DBStructure.cls_ParamSync". Other
    ''' configs use their own full class name.
    ''' </summary>
    <Field(Sync:=False)> Public ReadOnly Property SyncClassType As String
        Get
            Dim strParamPrefix = "PARAM."

            If FullClassName.ToUpper.StartsWith(strParamPrefix.ToUpper) Then
                Return "DBStructure.cls_ParamSync"
            Else
                Return FullClassName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Looks up the enum member by name and returns its DescriptionAttribute text, or the member
    ''' name when it has no description.
    ''' </summary>
    Private Function GetEnumDescription(ByVal value As [Enum]) As String

        Dim attributes As ComponentModel.DescriptionAttribute() =
          DirectCast(value.GetType().GetField(value.ToString()).GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False), ComponentModel.DescriptionAttribute())

        If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
            Return attributes(0).[Description]
        Else
            Return value.ToString()
        End If

    End Function
#End Region

    ' This class has been created as there was no property which will act as a link 
    ' for Parent-child relationship between SyncConfig objects.

    Private _SyncConfigDependantClasses As New List(Of cls_SyncConfig)
    <Field(Sync:=False)> Public Property SyncConfigDependantClasses As List(Of cls_SyncConfig)
        Get
            Return _SyncConfigDependantClasses
        End Get
        Set(value As List(Of cls_SyncConfig))
            ' The change is reported under the name "DependantClasses", not the property name.
            _SyncConfigDependantClasses = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("DependantClasses")
        End Set
    End Property

    ' All the columns to be included for the sync method.
    Private _SyncColumns As New List(Of String)
    <Field(Sync:=False)> Public Property SyncColumns As List(Of String)
        Get
            Return _SyncColumns
        End Get
        Set(value As List(Of String))
            _SyncColumns = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("SyncColumns")
        End Set
    End Property

    ' List of errors that each config can have.
    <Field(Sync:=False)> Public ReadOnly Property SyncConfigErrors As New List(Of ClassFieldError)
    <Field(Sync:=False)> Public ReadOnly Property SyncConfigErrorCount As Integer
        Get
            ' Reads the backing field of the auto-implemented SyncConfigErrors, which is the same
            ' list.
            Return _SyncConfigErrors.Count
        End Get
    End Property


    ' Below properties are to be edited on the Sync Screen and to be synced between Client and Server.
    ' Below property specifies if the Sync Config is active or not.
    Private _Active As Boolean
    <Field(Sync:=True)> Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("Active")
        End Set
    End Property

    Private _RecordsUpdated As Integer
    <Field(Sync:=False)> Public Property RecordsUpdated As Integer
        Get
            Return _RecordsUpdated
        End Get
        Set(value As Integer)
            _RecordsUpdated = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("RecordsUpdated")
        End Set
    End Property

    <Field(Sync:=False)> Public Property ValidationCompleted As Boolean

    ' Warehouse Dependency. Sync Configs are made Warehouse specific
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse",
           FilterName:="WarehouseId", IgnoreValidation:=True)>
    Public Property WarehouseId As Long
    <Field(Sync:=False)> Public Property WarehouseCode As String

    ' Sync Interval time
    <Field(Sync:=True)> Public Property SyncInterval As Decimal

    ' Property to display when comparing a config for sync on grid
    Private _UpdateDateTimeOffset As DateTimeOffset
    <Field(Sync:=False)> Public Property UpdateDateTimeOffset As DateTimeOffset
        Get
            Return _UpdateDateTimeOffset
        End Get
        Set(value As DateTimeOffset)
            _UpdateDateTimeOffset = value
            ' Inform Sync class that this property has changed so it can be synced.
            PropertyChangedEventHandler("UpdateDateTimeOffset")
        End Set
    End Property

    'Property to identify whether a SyncConfig class is a Lookup Dependancty of other. 
    'If the class is marked as a Lookup dependancy, is will be updated through Process step
    Private _IsLookupDependancy As Boolean
    ''' <summary>
    ''' Typed Object so any value CBool accepts can be assigned, such as Boolean, a number or
    ''' "True"; Nothing becomes False. Unlike the synced properties, the setter does not call
    ''' PropertyChangedEventHandler.
    ''' </summary>
    <Field(Sync:=False)> Public Property IsLookupDependancy As Object
        Get
            Return _IsLookupDependancy
        End Get
        Set(value As Object)
            _IsLookupDependancy = CBool(value)
        End Set
    End Property

    ' Property to return Sync duration so that is can be used for logging
    <Field(Sync:=False)> Public ReadOnly Property SyncDuration() As String
        ' Either get or post sync date is used. LastGet will have value for ServerGet
        ' Post will have value for ClientGet
        Get
            Dim lastSyncDateTime As DateTimeOffset
            If LastGetSyncDateTime = DateTimeOffset.MinValue Then
                lastSyncDateTime = LastPostSyncDateTime
            Else
                lastSyncDateTime = LastGetSyncDateTime
            End If

            Dim ts As TimeSpan
            ' If sync completes without sync being deleted, then LastGetSyncDateTime always greater
            If lastSyncDateTime >= SyncRequestDateTime Then
                ts = lastSyncDateTime - SyncRequestDateTime
            Else
                ' If sync is stopped and then deleted from SyncConfig table, then SyncREquestDateTime will be greater.
                ts = (DateTime.Now) - SyncRequestDateTime
            End If

            ' The largest non-zero unit picks the format and %h, %m and %s are components, not
            ' totals. Example: 1 hour 5 minutes 3 seconds gives "1 hrs 5 mins 3 secs", and 26
            ' hours gives "1 days 2 hrs 0 mins 0 secs".
            If ts.Days > 0 Then
                Return String.Format("{0:%d} days {0:%h} hrs {0:%m} mins {0:%s} secs", ts)
            ElseIf ts.Hours > 0 Then
                Return String.Format("{0:%h} hrs {0:%m} mins {0:%s} secs", ts)
            ElseIf ts.Minutes > 0 Then
                Return String.Format("{0:%m} mins {0:%s} secs", ts)
            Else
                Return String.Format("{0:%s} secs", ts)
            End If
        End Get
    End Property

    ' Hidden Property to identify if the caller form has an Event listener for StatusChanged event
    <Field(Sync:=False)> Public ReadOnly Property StatusChangedEventHasListener As Boolean
        Get
            ' VB keeps an event's handlers in the hidden StatusChangedEvent field, which is
            ' Nothing while no handler is attached.
            If StatusChangedEvent Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get

    End Property

    ' This is a method to add errors to the sync config, making sure no duplicates are added.
    ' Errors with only same message is considered duplicates and not added.
    Public Sub AddError(ByVal syncConfigError As ClassFieldError, Optional ByVal allowMessageToBeDuplicated As Boolean = False)
        ' Without the flag, a new error is dropped when any existing error has the same message
        ' ignoring case; other fields are not compared.
        If allowMessageToBeDuplicated Then
            _SyncConfigErrors.Add(syncConfigError)
        Else
            If _
            (From m In SyncConfigErrors Where m.Message.ToUpper = syncConfigError.Message.ToUpper).ToList.Count = 0 _
            Then
                _SyncConfigErrors.Add(syncConfigError)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Carries the status value passed to StatusChanged handlers.
    ''' </summary>
    Public Class SyncConfigStatusEventArgs
        Inherits EventArgs
        Public Property Status As SyncConfigStatus

    End Class

    ''' <summary>
    ''' Implementations are held in SyncConfigClassMethod. GetSelectDataset reads one chunk of rows
    ''' after lastSyncGUID and lastSyncDateTime; SyncUpdate applies a received DataSet and returns
    ''' one result per outcome.
    ''' </summary>
    Public Interface ISyncConfigMethod
        ' Method to get SYnc dataset and the last sync guid.
        Function GetSelectDataset(ByVal typConnection As clsConnectionVars, ByVal syncConfig As cls_SyncConfig,
                                  ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid,
                                  ByVal syncFilters As List(Of SyncFilter), ByVal lastSyncDateTime As DateTimeOffset,
                                  ByVal dteProcessStartTime As DateTimeOffset) As SyncResult
        Function SyncUpdate(ByVal typConnection As clsConnectionVars, ByVal dtsData As DataSet,
                            ByVal syncConfig As cls_SyncConfig) As List(Of SyncResult)
    End Interface

End Class
