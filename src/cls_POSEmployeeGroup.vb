' Describes an employee group row of table POSEmployeeGroup for the icsSync layer. Its
' cls_Sync.Field attributes mark which members take part in synchronization: the local ID is
' marked Sync:=False, while the description, the name and the two yes/no flags are synced.
Imports icsSync

<cls_Sync.Table("POSEmployeeGroup", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_POSEmployeeGroup
    Inherits cls_Sync
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public NotLoggedInGroup As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    Private _sName As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Name() As String
        Get
            Return _sName
        End Get
        Set(ByVal Value As String)
            _sName = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so callers can add to it at once. The setter
    ''' replaces the whole list.
    ''' </summary>
    Private _typPOSEmployeeGroupFunctions As New List(Of DBStructure.cls_POSEmployeeGroupFunction)
    <cls_Sync.Field(Sync:=False)>
    Public Property POSEmployeeGroupFunctions() As List(Of DBStructure.cls_POSEmployeeGroupFunction)
        Get
            Return _typPOSEmployeeGroupFunctions
        End Get
        Set(ByVal value As List(Of DBStructure.cls_POSEmployeeGroupFunction))
            _typPOSEmployeeGroupFunctions = value
        End Set
    End Property

End Class
