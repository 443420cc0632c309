' Maps a POS group row of table POSGroup and keeps its link rows in POSGroupScreen in step with
' it. Inserting a new group also inserts one link to POSScreenID, while an update leaves the links
' alone. Deleting the group removes every link row whose POSGroupID matches. POSScreenID is not
' synced and matters only at insert time. Save and Delete follow the same order as the sibling POS
' attribute classes: this class's own row first on save, the base first on delete.
Imports icsSync

<cls_Sync.Table("POSGroup", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
<cls_POSAttribute.Table("POSGroup")>
Public Class cls_POSGroup
    Inherits cls_POSAttributeBase

    Public Const UNNAMED_GROUP As String = "(unnamed group)"

    <cls_Sync.Field(Sync:=True)>
    Public Name As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    <cls_Sync.Field(Sync:=False)>
    Public POSScreenID As Long

    Private _DataBindingList As New List(Of DBStructure.cls_POSDataBinding)
    Public Property DataBindingList As List(Of DBStructure.cls_POSDataBinding)
        Get
            Return _DataBindingList
        End Get
        Set(ByVal value As List(Of DBStructure.cls_POSDataBinding))
            _DataBindingList = value
        End Set
    End Property
    Private _PreviousGroupName As String = ""
    Public Property PreviousGroupName As String
        Get
            Return _PreviousGroupName
        End Get
        Set(ByVal value As String)
            _PreviousGroupName = value
        End Set
    End Property

    <cls_Sync.Field(Sync:=False)>
    Public Overloads Property ReferenceTypeID As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(ByVal value As Long)
            MyBase.ReferenceTypeID = value
        End Set
    End Property

    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property DisplayName() As String
        Get
            ' An empty name shows as "(unnamed group)"; a name made only of spaces is not empty
            ' and is returned as is.
            If Me.Name = "" Then
                Return UNNAMED_GROUP
            End If
            Return Me.Name
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)
    End Sub

    Public Sub SaveObject()
        If ID = 0 Then
            Call DBStructure.clsPOSGroup.InsertPOSGroup(Me, Me.typConnection)
            ' The link is written only when ID has become positive after the insert call, so no
            ' link row is created while ID is still 0.
            If ID > 0 Then
                Call DBStructure.clsPOSGroupScreen.InsertPOSGroupScreen(New cls_POSGroupScreen With {.POSGroupID = ID, .POSScreenID = POSScreenID}, Me.typConnection)
            End If
        Else
            Call DBStructure.clsPOSGroup.UpdatePOSGroup(Me, Me.typConnection)
        End If
    End Sub

    Public Overloads Function Delete()
        MyBase.Delete()
        Me.DeleteObject()
    End Function
    Public Sub DeleteObject()
        If ID > 0 Then
            Call DBStructure.clsPOSGroup.DeletePOSGroup(Me, Me.typConnection)
            Dim lst As New List(Of DBStructure.cls_POSGroupScreen)
            Dim item As DBStructure.cls_POSGroupScreen
            ' ID is a Long, so the filter text is a plain number, for example "WHERE POSGroupID =
            ' 42".
            lst = DBStructure.clsPOSGroupScreen.GetPOSGroupScreens("WHERE POSGroupID = " & ID, Me.typConnection)
            For Each item In lst
                Call DBStructure.clsPOSGroupScreen.DeletePOSGroupScreen(item, Me.typConnection)
            Next
        End If
    End Sub

    Public Overloads Function Save()
        Me.SaveObject()
        MyBase.Save()
    End Function
End Class
