' Maps a POS label row of table POSLabel, tied to a group by POSGroupID, and persists it through
' DBStructure.clsPOSLabel. Its save and delete flow matches the image class: its own row is
' written before the base Save, and the base Delete runs before its own row is removed. Name and
' description are synced, while the binding list and ReferenceTypeID are marked Sync:=False.
Imports icsSync

<cls_Sync.Table("POSLabel", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
<cls_POSAttribute.Table("POSLabel")>
Public Class cls_POSLabel
    Inherits cls_POSAttributeBase

    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_POSGroup", GUIDLookup:=True, GUIDLookupTable:="POSGroup")>
    Public POSGroupID As Long


    ''' <summary>
    ''' An Overloads redeclaration whose only effect is the Sync:=False attribute; storage stays in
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

    Private _sName As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Name As String
        Get
            Return _sName
        End Get
        Set(ByVal value As String)
            _sName = value
        End Set
    End Property

    Private _sDescription As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Description As String
        Get
            Return _sDescription
        End Get
        Set(ByVal value As String)
            _sDescription = value
        End Set
    End Property

    Private _lstDataBinding As New List(Of DBStructure.cls_POSDataBinding)
    <cls_Sync.Field(Sync:=False)>
    Public Property DataBindingList As List(Of DBStructure.cls_POSDataBinding)
        Get
            Return _lstDataBinding
        End Get
        Set(ByVal value As List(Of DBStructure.cls_POSDataBinding))
            _lstDataBinding = value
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
            ' A new label has ID 0 and is inserted; every other ID takes the update path.
            If ID = 0 Then
                Call DBStructure.clsPOSLabel.InsertPOSLabel(Me, Me.typConnection)
            Else
                Call DBStructure.clsPOSLabel.UpdatePOSLabel(Me, Me.typConnection)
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
        ' Only positive IDs reach the database, so an unsaved label is never passed to
        ' DeletePOSLabel.
        If ID > 0 Then
            Call DBStructure.clsPOSLabel.DeletePOSLabel(Me, Me.typConnection)
        End If
    End Sub

End Class
