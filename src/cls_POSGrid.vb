' Maps a POS grid row of table POSGrid, which names an SQL statement and the group it belongs to,
' and persists it through DBStructure.clsPOSGrid. Save runs SaveObject before the base Save, and
' Delete runs the base Delete before DeleteObject. Both lists start empty and are excluded from
' sync. ReferenceTypeID is also excluded, and it is redeclared only to carry that attribute.
Imports icsSync

<cls_Sync.Table("POSGrid", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
<cls_POSAttribute.Table("POSGrid")>
Public Class cls_POSGrid
    Inherits cls_POSAttributeBase

    <cls_Sync.Field(Sync:=True)>
    Public SQLStatementName As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Name As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_POSGroup", GUIDLookup:=True, GUIDLookupTable:="POSGroup")>
    Public POSGroupID As Long

    <cls_Sync.Field(Sync:=False)>
    Public Overloads Property ReferenceTypeID As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(ByVal value As Long)
            MyBase.ReferenceTypeID = value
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

    Public Sub New()

    End Sub

    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)
    End Sub

    Public Sub SaveObject()
        Try
            ' A zero ID means insert; any nonzero ID, even a negative one, takes the update path.
            If ID = 0 Then
                Call DBStructure.clsPOSGrid.InsertPOSGrid(Me, Me.typConnection)
            Else
                Call DBStructure.clsPOSGrid.UpdatePOSGrid(Me, Me.typConnection)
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
        ' Nonpositive IDs never reach the database, so deleting a grid that was never saved only
        ' runs the base Delete.
        If ID > 0 Then
            Call DBStructure.clsPOSGrid.DeletePOSGrid(Me, Me.typConnection)
        End If
    End Sub

    ''' <summary>
    ''' Runs the row insert or update before the base Save, the reverse of the order Delete uses.
    ''' </summary>
    Public Overloads Function Save()
        Me.SaveObject()
        MyBase.Save()
    End Function
End Class
