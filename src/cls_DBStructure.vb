''' <summary>
''' Declares data holders. Two classes derive from icsSync.cls_Sync and get their table name and
''' per-field settings from that library's Table and Field attributes. The rest are a setup payload
''' with its wrapper, a per-field old and new value pair, an operation result and a task result.
''' Only clsFieldInfo and clsResult hold logic, in read-only properties that their constructors fill
''' once. In both synced classes, ID is the field marked Sync:=False, and SyncConfigID names
''' DBStructure.cls_SyncConfig with a GUID lookup on SyncConfig.
''' </summary>
<icsSync.cls_Sync.Table("SyncLog", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SyncLog
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_SyncConfig", GUIDLookup:=True, GUIDLookupTable:="SyncConfig")>
    Public SyncConfigID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public SyncDateTime As DateTime

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Result As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public RecordsUpdated As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Message As String

End Class
<icsSync.cls_Sync.Table("SyncLogStatus", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SyncLogStatus
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ClassName As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public SyncRequestDateTime As DateTimeOffset

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastGetSyncDateTime As DateTimeOffset

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastGetSyncGUID As System.Guid

    ''' <summary>
    ''' The WarehouseId filter name and the dependency on DBStructure.cls_WMS_Warehouse appear only
    ''' on this field. The SyncConfigID below also sets IgnoreValidation, which the SyncConfigID in
    ''' cls_SyncLog does not.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")>
    Public WarehouseID As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public SyncStatus As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastPostSyncDateTime As DateTimeOffset

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastPostSyncGUID As System.Guid

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_SyncConfig", GUIDLookup:=True, GUIDLookupTable:="SyncConfig", IgnoreValidation:=True)>
    Public SyncConfigID As Long

End Class

Public Class cls_SyncSetup

    Public DBVersion As Decimal
    ''' <summary>
    ''' These fields start as empty containers, so a new setup never holds Nothing here. DBVersion
    ''' starts at 0.
    ''' </summary>
    Public WarehouseGUID As New List(Of Guid)
    Public SyncConfigs As New DataSet
    Public Warehouses As New DataSet

End Class

Public Class SyncSetupWrapper

    ''' <summary>
    ''' Stays Nothing until assigned; the wrapper does not create a cls_SyncSetup itself.
    ''' </summary>
    Public Data As cls_SyncSetup

End Class

Public Class clsFieldInfo

    Private _sFieldName As String
    Private _sOldValue As String
    Private _sNewValue As String
    Public ReadOnly Property FieldName As String
        Get
            Return _sFieldName
        End Get
    End Property
    Public ReadOnly Property OldValue As String
        Get
            Return _sOldValue
        End Get
    End Property
    Public ReadOnly Property NewValue As String
        Get
            Return _sNewValue
        End Get
    End Property
    Public ReadOnly Property DataChanged As Boolean
        Get
            ' Plain string inequality. In Visual Basic, Nothing compares equal to an empty string,
            ' so an old value of Nothing and a new value of "" count as unchanged.
            Return (_sNewValue <> _sOldValue)
        End Get
    End Property

    Public Sub New(sFieldName As String, sOldValue As String, sNewValue As String)
        _sFieldName = sFieldName
        _sOldValue = sOldValue
        _sNewValue = sNewValue
    End Sub

End Class

Public Class clsResult

    Private _sCode As String
    ''' <summary>
    ''' -1 means no row number; only the constructor that takes iRowNumber sets another value.
    ''' </summary>
    Private _iRowNumber As Integer = -1
    Private _bSuccess As Boolean
    Private _sMessage As String
    ''' <summary>
    ''' Starts as an empty list. The constructors that take a List replace it with the caller's own
    ''' instance, so later changes to that list show in FieldsChanged, and passing Nothing leaves it
    ''' Nothing.
    ''' </summary>
    Private _lstFieldsChanged As New List(Of clsFieldInfo)
    Public ReadOnly Property Code As String
        Get
            Return _sCode
        End Get
    End Property
    Public ReadOnly Property RowNumber As Integer
        Get
            Return _iRowNumber
        End Get
    End Property
    Public ReadOnly Property Success As Boolean
        Get
            Return _bSuccess
        End Get
    End Property
    Public ReadOnly Property Message As String
        Get
            Return _sMessage
        End Get
    End Property
    Public ReadOnly Property FieldsChanged As List(Of clsFieldInfo)
        Get
            Return _lstFieldsChanged
        End Get
    End Property

    Public Sub New(sCode As String, bSuccess As Boolean)
        _sCode = sCode
        _bSuccess = bSuccess
    End Sub
    Public Sub New(sCode As String, bSuccess As Boolean, sMessage As String)
        MyClass.New(sCode, bSuccess)
        _sMessage = sMessage
    End Sub
    Public Sub New(sCode As String, bSuccess As Boolean, typFieldInfo As clsFieldInfo)
        MyClass.New(sCode, bSuccess)
        _lstFieldsChanged.Add(typFieldInfo)
    End Sub
    Public Sub New(sCode As String, bSuccess As Boolean, lstFieldsChanged As List(Of clsFieldInfo))
        MyClass.New(sCode, bSuccess)
        _lstFieldsChanged = lstFieldsChanged
    End Sub
    Public Sub New(sCode As String, bSuccess As Boolean, sMessage As String, lstFieldsChanged As List(Of clsFieldInfo))
        MyClass.New(sCode, bSuccess, sMessage)
        _lstFieldsChanged = lstFieldsChanged
    End Sub
    ''' <summary>
    ''' Sets every field directly instead of chaining to another constructor, and keeps the default
    ''' empty change list.
    ''' </summary>
    Public Sub New(sCode As String, bSuccess As Boolean, sMessage As String, iRowNumber As Integer)
        _sCode = sCode
        _bSuccess = bSuccess
        _sMessage = sMessage
        _iRowNumber = iRowNumber
    End Sub
End Class
''' <summary>
''' Settable outcome of one task run; nothing in this class sets or checks these values.
''' </summary>
Public Class clsTaskResult
    Property ProcessedFile As String
    Property CreatedFile As String
    Property TimedOut As Boolean
    Property AbortedEarly As Boolean
End Class
