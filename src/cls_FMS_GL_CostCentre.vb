' Sync entity for a GL cost centre, derived from cls_Sync. ID and _OrigRequiresApproval are marked
' Sync:=False. CostCentreGroupID resolves through a GUID lookup against PARAM. Clone is a shallow
' MemberwiseClone and returns Nothing on error.
Imports icsSync

<cls_Sync.Table("FMS_GL_CostCentre", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_GL_CostCentre
    Inherits cls_Sync

    ' Primary key
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    ' Table Fields
    <cls_Sync.Field(Sync:=True)>
    Public Code As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    ''' <summary>
    ''' New cost centres start active.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public LastUpdated As DateTime

    <cls_Sync.Field(Sync:=True)>
    Public RequiresApproval As DBConnector.YesNoType = DBConnector.YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public ParentCompanyID As Long

    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_COST_CENTRE_GROUP")>
    Public CostCentreGroupID As Long

    ' Special Fields
    <cls_Sync.Field(Sync:=False)>
    Public _OrigRequiresApproval As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GL_CostCentre
        Dim ocClone As New cls_FMS_GL_CostCentre

        Try
            ocClone = MyBase.MemberwiseClone()
            Return ocClone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
End Class
