' Maps one GLMatrixDetail row, which links a matrix header to an account, a location and a cost
' centre, each declared as a GUID lookup, plus an active flag. Clone returns a memberwise copy and
' is called from the header's Clone.
Imports icsSync
Imports DBConnector

<cls_Sync.Table("GLMatrixDetail", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_GLMatrixDetail
    Inherits icsSync.cls_Sync
    ''' <summary>
    ''' Only ID is not synced. The lowercase sync:= on the links below is the same argument as
    ''' Sync:=, because Visual Basic ignores case in names.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public ID As Long
    ''' <summary>
    ''' The links start at 0, the Long default, until they are set.
    ''' </summary>
    <cls_Sync.Field(sync:=True, dependantClass:="DBStructure.cls_GLMatrixHeader", GuidLookup:=True, GuidLookupTable:="GLMatrixHeader")> Public GLMatrixHeaderID As Long = 0
    <cls_Sync.Field(sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Account", GuidLookup:=True, GuidLookupTable:="FMS_GL_Account")> Public AccountID As Long = 0
    <cls_Sync.Field(sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Location", GuidLookup:=True, GuidLookupTable:="FMS_GL_Location")> Public LocationID As Long = 0
    <cls_Sync.Field(sync:=True, dependantClass:="DBStructure.cls_FMS_GL_CostCentre", GuidLookup:=True, GuidLookupTable:="FMS_GL_CostCentre")> Public CostCentreID As Long = 0
    <cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    Function Clone(ByVal typConnection As clsConnectionVars) As cls_GLMatrixDetail
        Clone = Nothing
        Dim typNewInfo As New cls_GLMatrixDetail
        Try
            typNewInfo = DirectCast(Me.MemberwiseClone, cls_GLMatrixDetail)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        Finally
            Clone = typNewInfo
        End Try
    End Function

End Class
