' Maps one row of the FMS_GL_Location table onto the icsSync base class, and Clone returns a
' memberwise copy of it, logging any error through the connection's handler.
Imports icsSync
Imports DBConnector


<cls_Sync.Table("FMS_GL_Location", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_GL_Location
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' ID is the only field marked Sync:=False; every other column in this class is declared for
    ''' synchronisation.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=True)> Public Code As String = ""
    <cls_Sync.Field(Sync:=True)> Public Description As String = ""
    <cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    <cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
<cls_Sync.Field(Sync:=True)>Public IsChildLocation As YesNoType = YesNoType.No
    ''' <summary>
    ''' The group is declared as a GUID lookup into the PARAM table against Param.GL_LOCATION_GROUP,
    ''' not as a plain synced number.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_LOCATION_GROUP")> Public LocationGroupID As Long
    Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Location
        Clone = Nothing
        Dim typNewInfo As New cls_FMS_GL_Location
        Try
            typNewInfo = DirectCast(Me.MemberwiseClone, cls_FMS_GL_Location)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        Finally
            Clone = typNewInfo
        End Try
    End Function

End Class
