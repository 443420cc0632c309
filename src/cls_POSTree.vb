' Entity classes for the POSClickFunction, POSDataBinding and POSTreeList tables, each derived
' from cls_POSAttributeBase. Their Table and Field attributes mark which members take part in sync
' and how the lookup columns resolve. Click functions and data bindings point at their owning
' control through ReferenceID plus ReferenceTypeID. cls_POSTreeList adds Save and Delete, which
' route to the shared methods of clsPOSTreeList using its typConnection.
Imports DBConnector.clsDBConnector
Imports icsSync.cls_Sync
Imports ICS_Enums

<Table("POSClickFunction", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_POSClickFunction
    Inherits cls_POSAttributeBase

    <Field(Sync:=False)> Public State As ePOSObjectState
    <Field(Sync:=True, LookUpFieldName:="ReferenceTypeID")> _
    Public Property ReferenceID() As Long
        Get
            Return m_ReferenceID
        End Get
        Set(ByVal value As Long)
            m_ReferenceID = value
        End Set
    End Property
    Private m_ReferenceID As Long

    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.POS_ATTRIBUTE_REFERENCE", LookupTableName:="Param.POS_ATTRIBUTE_REFERENCE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")> _
    Public Property ReferenceTypeID() As Long
        Get
            Return m_ReferenceTypeID
        End Get
        Set(ByVal value As Long)
            m_ReferenceTypeID = value
        End Set
    End Property
    Private m_ReferenceTypeID As Long

    <Field(Sync:=True)> _
    Public Property Sequence() As Long
        Get
            Return m_Sequence
        End Get
        Set(ByVal value As Long)
            m_Sequence = value
        End Set
    End Property
    Private m_Sequence As Long

    <Field(Sync:=True)> _
    Public Property ClickFunction() As String
        Get
            Return m_ClickFunction
        End Get
        Set(ByVal value As String)
            m_ClickFunction = value
        End Set
    End Property
    Private m_ClickFunction As String = ""

    <Field(Sync:=True)> _
    Public Property ApplyToObject() As String
        Get
            Return m_ApplyToObject
        End Get
        Set(ByVal value As String)
            m_ApplyToObject = value
        End Set
    End Property
    Private m_ApplyToObject As String = ""


    <Field(Sync:=True)> _
    Public Property LastUpdated() As Date
        Get
            Return m_LastUpdated
        End Get
        Set(ByVal value As Date)
            m_LastUpdated = value
        End Set
    End Property
    Private m_LastUpdated As Date

    <Field(Sync:=False)> _
    Public ReadOnly Property FullDescription As String
        Get
            ' Example: Sequence 3, ClickFunction "Open" and ApplyToObject "Grid1" give "3. Open
            ' (Grid1)"; with ApplyToObject empty the result is "3. Open".
            Dim sReturn As String = Sequence & ". "
            sReturn &= ClickFunction
            If ApplyToObject <> "" Then sReturn &= " (" & ApplyToObject & ")"
            Return sReturn
        End Get
    End Property

    Public Sub New()
    End Sub
End Class

<Table("POSDataBinding", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_POSDataBinding
    Inherits cls_POSAttributeBase

    <Field(Sync:=True, LookUpFieldName:="ReferenceTypeID")> Public ReferenceID As Long
    <Field(Sync:=True)> Public ReferencePropertyName As String = ""
    <Field(Sync:=True)> Public BindingDataSource As String = ""
    <Field(Sync:=True)> Public BindingMember As String = ""
    <Field(Sync:=True)> Public LastUpdated As Date
    <Field(Sync:=False)> Public State As ePOSObjectState

    ''' <summary>
    ''' Redeclared with Overloads to carry its own Field attribute. Both accessors go to
    ''' MyBase.ReferenceTypeID, so the two always hold one value.
    ''' </summary>
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.POS_ATTRIBUTE_REFERENCE", LookupTableName:="Param.POS_ATTRIBUTE_REFERENCE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public Overloads Property ReferenceTypeID() As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(ByVal value As Long)
            MyBase.ReferenceTypeID = value
        End Set
    End Property

    <Field(Sync:=False)> _
    Public ReadOnly Property FullDescription As String
        Get
            ' Example: "Text", "Customers" and "Name" give "Text --> Customers.Name".
            Return ReferencePropertyName & " --> " & BindingDataSource & "." & BindingMember
        End Get
    End Property

    Public Sub New()
    End Sub
End Class

<Table("POSTreeList", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
<cls_POSAttribute.Table("POSTreeList")> _
Public Class cls_POSTreeList
    Inherits cls_POSAttributeBase

    ''' <summary>
    ''' DeletePOSTreeList sets this to 0 to detach the list instead of deleting its row.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_POSGroup", GUIDLookup:=True, GUIDLookupTable:="POSGroup")> Public POSGroupID As Long
    Private _sName As String = ""
    Private _sDescription As String = ""
    ''' <summary>
    ''' Starts as an empty list, so the insert and update paths can walk it on a new object.
    ''' </summary>
    Private _lstDataBinding As List(Of cls_POSDataBinding) = New List(Of cls_POSDataBinding)

    ''' <summary>
    ''' The POSTreeList SQL has no column for this; clsPOSTreeList fills it from the
    ''' POS_ATTRIBUTE_REFERENCE parameter on load and on insert.
    ''' </summary>
    <Field(Sync:=False)> Public Overloads Property ReferenceTypeID As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(value As Long)
            MyBase.ReferenceTypeID = value
        End Set
    End Property

    <Field(Sync:=True)> _
    Public Property Name As String
        Get
            Return _sName
        End Get
        Set(ByVal value As String)
            _sName = value
        End Set
    End Property

    <Field(Sync:=True)> _
    Public Property Description As String
        Get
            Return _sDescription
        End Get
        Set(ByVal value As String)
            _sDescription = value
        End Set
    End Property

    <Field(Sync:=False)> _
    Public Property DataBindingList As List(Of cls_POSDataBinding)
        Get
            Return _lstDataBinding
        End Get
        Set(value As List(Of cls_POSDataBinding))
            _lstDataBinding = value
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Populate_POSTreeLists builds each list this way, while Populate_POSTreeList uses the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        MyBase.New(typConnection)
    End Sub

    ''' <summary>
    ''' SaveObject runs before MyBase.Save, so for a new list the insert has already set ID from the
    ''' identity value.
    ''' </summary>
    Public Function Save()
        SaveObject()
        MyBase.Save()
    End Function

    Public Sub SaveObject()
        Try
            ' An ID of 0 marks a list not yet stored, so it is inserted; any other ID is updated.
            If Me.ID = 0 Then
                clsPOSTreeList.InsertPOSTreeList(Me, Me.typConnection)
            Else
                clsPOSTreeList.UpdatePOSTreeList(Me, Me.typConnection)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs the base Delete first, the reverse of the order used by Save.
    ''' </summary>
    Public Function Delete()
        MyBase.Delete()
        DeleteObject()
    End Function

    Public Sub DeleteObject()
        ' Skips lists with no stored ID; for the rest, POSGroupID is zeroed and the links are
        ' removed, but the row is kept.
        If Me.ID > 0 Then clsPOSTreeList.DeletePOSTreeList(Me, Me.typConnection)
    End Sub
End Class
