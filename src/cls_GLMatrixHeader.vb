' Maps one GLMatrixHeader row: a matrix name from PARAM, five pairs of table type and table ID, a
' last-updated date and one attached detail. Each table ID is tied by name to its type field.
' Clone copies the header memberwise and then replaces the detail with the detail's own copy.
Imports icsSync

<cls_Sync.Table("GLMatrixHeader", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_GLMatrixHeader
    Inherits icsSync.cls_Sync
    <cls_Sync.Field(Sync:=False)> Public ID As Long
''' <summary>
''' The matrix name is a GUID lookup into PARAM against Param.GL_MATRIX_NAME.
''' </summary>
<cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_MATRIX_NAME")> Public GLMatrixCodeID As Long
''' <summary>
''' Each of the five type fields is a PARAM lookup against Param.MATRIX_TABLE, with
''' LookupTableFieldName set to ID and LookupReferenceTableFieldName set to Numfield1.
''' </summary>
<cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.MATRIX_TABLE", LookupTableName:="Param.MATRIX_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="Numfield1")> Public GLMatrixTableTypeID_1 As Long
<cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.MATRIX_TABLE", LookupTableName:="Param.MATRIX_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="Numfield1")> Public GLMatrixTableTypeID_2 As Long
<cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.MATRIX_TABLE", LookupTableName:="Param.MATRIX_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="Numfield1")> Public GLMatrixTableTypeID_3 As Long
<cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.MATRIX_TABLE", LookupTableName:="Param.MATRIX_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="Numfield1")> Public GLMatrixTableTypeID_4 As Long
<cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.MATRIX_TABLE", LookupTableName:="Param.MATRIX_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="Numfield1")> Public GLMatrixTableTypeID_5 As Long

    ''' <summary>
    ''' lookUpFieldName names the type field as a string. Renaming a GLMatrixTableTypeID_n field
    ''' therefore means editing the matching string here; for example, GLMatrixTableID_3 points to
    ''' GLMatrixTableTypeID_3.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, lookUpFieldName:="GLMatrixTableTypeID_1")> Public GLMatrixTableID_1 As Long
    <cls_Sync.Field(Sync:=True, lookUpFieldName:="GLMatrixTableTypeID_2")> Public GLMatrixTableID_2 As Long
    <cls_Sync.Field(Sync:=True, lookUpFieldName:="GLMatrixTableTypeID_3")> Public GLMatrixTableID_3 As Long
    <cls_Sync.Field(Sync:=True, lookUpFieldName:="GLMatrixTableTypeID_4")> Public GLMatrixTableID_4 As Long
    <cls_Sync.Field(Sync:=True, lookUpFieldName:="GLMatrixTableTypeID_5")> Public GLMatrixTableID_5 As Long

    <cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    ''' <summary>
    ''' The detail is created empty along with the header and is not synced.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public GLMatrixDetail As New cls_GLMatrixDetail

    Function Clone(ByVal typConnection As clsConnectionVars) As cls_GLMatrixHeader
        Clone = Nothing
        Dim objClone As New cls_GLMatrixHeader
        Try
            objClone = DirectCast(Me.MemberwiseClone, cls_GLMatrixHeader)
            With objClone
                ' Without this step, the copy would share the original's detail object.
                If Not IsNothing(Me.GLMatrixDetail) Then .GLMatrixDetail = Me.GLMatrixDetail.Clone(typConnection)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            Clone = objClone
        End Try
    End Function

End Class
