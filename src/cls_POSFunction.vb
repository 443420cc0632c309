' Maps a POS function row of table POSFunction and persists it through DBStructure.clsPOSFunction.
' Save writes this row first with SaveObject and then calls the base Save. Delete does the
' reverse: it runs the base Delete first and then removes the row. SaveObject chooses insert or
' update from ID, and DeleteObject does nothing for an object without a positive ID. The binding
' and click-function lists start empty and, like the shortcut key, are marked Sync:=False.
Imports icsSync

<cls_Sync.Table("POSFunction", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
<cls_POSAttribute.Table("POSFunction")>
Public Class cls_POSFunction
    Inherits cls_POSAttributeBase

    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_POSGroup", GUIDLookup:=True, GUIDLookupTable:="POSGroup")>
    Public POSGroupID As Long

    Private _Name As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Description As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Private _ShortcutKey As String = ""
    <cls_Sync.Field(Sync:=False)>
    Public Property ShortcutKey As String
        Get
            Return _ShortcutKey
        End Get
        Set(ByVal value As String)
            _ShortcutKey = value
        End Set
    End Property

    Private _DataBindingList As New List(Of cls_POSDataBinding)
    <cls_Sync.Field(Sync:=False)>
    Public Property DataBindingList As List(Of cls_POSDataBinding)
        Get
            Return _DataBindingList
        End Get
        Set(ByVal value As List(Of cls_POSDataBinding))
            _DataBindingList = value
        End Set
    End Property


    Private _ClickFunctionList As New List(Of cls_POSClickFunction)
    <cls_Sync.Field(Sync:=False)>
    Public Property ClickFunctionList As List(Of cls_POSClickFunction)
        Get
            Return _ClickFunctionList
        End Get
        Set(ByVal value As List(Of cls_POSClickFunction))
            _ClickFunctionList = value
        End Set
    End Property

    ''' <summary>
    ''' Redeclared with Overloads only to attach a Sync:=False attribute; the value itself lives in
    ''' the base class.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public Overloads Property ReferenceTypeID As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(ByVal value As Long)
            MyBase.ReferenceTypeID = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)
    End Sub

    Public Overloads Function Save()
        Me.SaveObject()
        MyBase.Save()
    End Function
    Public Sub SaveObject()
        Try
            ' ID 0 marks an object not yet in the database, so it is inserted; any other ID,
            ' including a negative one, is sent as an update.
            If ID = 0 Then
                Call DBStructure.clsPOSFunction.InsertPOSFunction(Me, Me.typConnection)
            Else
                Call DBStructure.clsPOSFunction.UpdatePOSFunction(Me, Me.typConnection)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Overloads Function Delete()
        MyBase.Delete()
        Me.DeleteObject()
    End Function
    Public Sub DeleteObject()
        ' Guards against deleting an unsaved object: an ID of 0 or below skips the database call.
        If ID > 0 Then
            Call DBStructure.clsPOSFunction.DeletePOSFunction(Me, Me.typConnection)
        End If
    End Sub

End Class
