''' <summary>
''' Base of every data class that takes part in the sync between a site's database and the server's.
''' The class is marked with <see cref="Table"/> (which table, and whether and how it syncs) and each
''' field or property with <see cref="Field"/> (whether the column is sent, and how an ID that points
''' at another table is carried across as that row's GUID). The sync jobs read these by reflection.
''' </summary>
Public Class cls_Sync
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>Raised by <see cref="PropertyChangedEventHandler"/> when a synced value is set.</summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The row's GUID: the key that matches the same row in every database. It is sent with the row
    ''' and used to find it on arrival, and an update never changes it (SyncKey).
    ''' </summary>
    <Field(Sync:=True, SyncKey:=True)>
    Public Property GUID As Guid

    ''' <summary>Tells listeners that the property <paramref name="name"/> has changed.</summary>
    Public Sub PropertyChangedEventHandler(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>How serious a <see cref="ClassFieldError"/> is.</summary>
    Public Enum ErrorType
        None = 0
        Critical = 1
    End Enum

    ''' <summary>
    ''' Marks a class as the image of one database table. Name is the table; IsSync says whether the
    ''' class takes part in the sync; SyncType names the class that syncs it; ClassLevelDependants
    ''' lists, separated by ";", the full class names whose rows must sync first.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
    Public Class Table
        Inherits Attribute

        Public Sub New(ByVal name As String, Optional ByVal isSync As Boolean = False, Optional ByVal syncType As Object = Nothing)
            Me.Name = name
            Me.IsSync = isSync
            Me.SyncType = syncType
        End Sub

        Public Property Name As String = ""
        Public Property IsSync As Boolean

        Private _SyncType As Object
        ''' <summary>
        ''' The class that syncs this table, by name ("icsSync.cls_Sync"). A Type may be given in its
        ''' place (SyncType:=GetType(cls_Sync)); it is kept as its full name, so SyncType is always text.
        ''' </summary>
        Public Property SyncType As Object
            Get
                Return _SyncType
            End Get
            Set(value As Object)
                If TypeOf value Is Type Then
                    _SyncType = DirectCast(value, Type).FullName
                Else
                    _SyncType = value
                End If
            End Set
        End Property

        Public Property ClassLevelDependants As String = ""
    End Class

    ''' <summary>
    ''' Marks a field or property of a synced class.
    ''' Sync: the column is read, sent and written. SyncKey: an update never changes it. LastSync: an
    ''' update sets it to the time of the sync. DBFieldName: the column's name where it differs from
    ''' the member's; DBFieldDataType: the SQL type the sent value is cast to.
    ''' GUIDLookup with GUIDLookupTable: the value is the ID of a row of that table; it travels as
    ''' that row's GUID and becomes the local ID again on arrival. IgnoreValidation: a GUID with no
    ''' local row gives 0 instead of failing, and the dependency is not checked.
    ''' DependantClass: the class ("Assembly.Class" or "Param.NAME") whose rows must sync first.
    ''' LookUpFieldName names the member holding the type of a two-part key, whose table is named by a
    ''' Param row: LookupTableName ("Param.NAME"), LookupTableFieldName (the Param column matched by
    ''' that member) and LookupReferenceTableFieldName (the Param column pointing at the table's row).
    ''' FilterName: the sync filter that selects rows by this field (FilterIncludeUnlinked: rows with
    ''' 0 too). UseParentFilter: select rows by the filters of the dependant classes.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class Field
        Inherits Attribute

        Public Sub New()
        End Sub

        Public Sub New(ByVal sync As Boolean, Optional ByVal dependantClass As Type = Nothing, Optional ByVal dbFieldName As String = "")
            Me.Sync = sync
            If dependantClass IsNot Nothing Then Me.DependantClass = dependantClass
            Me.DBFieldName = dbFieldName
        End Sub

        Public Property Sync As Boolean
        Public Property SyncKey As Boolean
        Public Property LastSync As Boolean
        Public Property DBFieldName As String = ""
        Public Property DBFieldDataType As String = ""
        Public Property GUIDLookup As Boolean
        Public Property GUIDLookupTable As String = ""
        Public Property IgnoreValidation As Boolean
        Private _DependantClass As Object = ""
        ''' <summary>
        ''' The class whose rows must sync first, by name. A Type may be given in its place
        ''' (DependantClass:=GetType(cls_Till)); it is kept as its full name, so this is always text.
        ''' </summary>
        Public Property DependantClass As Object
            Get
                Return _DependantClass
            End Get
            Set(value As Object)
                If TypeOf value Is Type Then
                    _DependantClass = DirectCast(value, Type).FullName
                Else
                    _DependantClass = value
                End If
            End Set
        End Property
        Public Property LookUpFieldName As String = ""
        Public Property LookupTableName As String = ""
        Public Property LookupTableFieldName As String = ""
        Public Property LookupReferenceTableFieldName As String = ""
        Public Property FilterName As String = ""
        Public Property FilterIncludeUnlinked As Boolean
        Public Property UseParentFilter As Boolean
    End Class

    ''' <summary>A class whose rows must sync before a field that points at them.</summary>
    Public Class DependantClass
        Public Property Name As String = ""
    End Class

    ''' <summary>A problem found in a sync class or one of its fields.</summary>
    Public Class ClassFieldError
        Public Property Message As String = ""
        Public Property ErrorType As ErrorType
    End Class

    ''' <summary>One member of a synced class with its <see cref="Field"/> attribute.</summary>
    Public Class ClassField
        Public Property Name As String = ""
        Public Property FieldAttributes As Field
        Public Property FieldType As Type
        Public Property DependantClasses As New List(Of DependantClass)
        Public Property ClassFieldErrors As New List(Of ClassFieldError)
    End Class

    ''' <summary>Selects the rows to sync: the field whose FilterName is FieldName must point at the row whose GUID is Value.</summary>
    Public Class SyncFilter
        Public Sub New(ByVal fieldName As String, ByVal value As Object)
            Me.FieldName = fieldName
            Me.Value = value
        End Sub

        Public Property FieldName As String = ""
        Public Property Value As Object
    End Class

    ''' <summary>The outcome of reading one chunk of rows, or of writing one row, of a sync.</summary>
    Public Class SyncResult
        Public Property IsSuccessful As Boolean
        Public Property Message As String = ""
        Public Property Data As DataSet
        ''' <summary>The GUID of the chunk's last row when the chunk was full (more may follow), else Guid.Empty.</summary>
        Public Property LastSyncGUID As Guid
        Public Property SyncResultGUIDs As New List(Of Guid)
        Public Property GUID As Guid
        Public Property SQL As String = ""
    End Class

End Class
