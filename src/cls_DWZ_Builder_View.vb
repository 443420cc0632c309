''' <summary>
''' Holds one view in a DWZ builder and how it joins to another view, as a record the icsSync base
''' class can synchronise. The Table and Field attributes mark which fields take part. ID and the
''' in-memory JoinToDBObject are excluded, while DWZBuilderID and JoinToViewID carry GUID lookup
''' settings naming the DWZ_Builder and DWZ_Builder_View tables. Clone copies the record along with
''' its joined view object.
''' </summary>
<icsSync.cls_Sync.Table("DWZ_Builder_View", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_DWZ_Builder_View
    Inherits icsSync.cls_Sync
    Implements ICloneable

    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Name As String = ""
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Builder", GUIDLookup:=True, GUIDLookupTable:="DWZ_Builder")> Public DWZBuilderID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ViewAlias As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ViewOrder As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public JoinType As cls_DWZ_Builder_View.eJoinType
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Builder_View", GUIDLookup:=True, GUIDLookupTable:="DWZ_Builder_View")> Public JoinToViewID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public JoinToField As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public JoinFromField As String = ""
    ''' <summary>
    ''' Object form of the view named by JoinToViewID. It is marked not to sync, so only the ID
    ''' travels with the record.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public JoinToDBObject As cls_DWZ_Builder_View

    Public Overrides Function ToString() As String

        Return Me.ViewAlias

    End Function

    Public Function Clone() As Object Implements ICloneable.Clone

        Dim oNewClass As cls_DWZ_Builder_View

        ' MemberwiseClone copies every field, including the strings and IDs. Only JoinToDBObject
        ' is replaced below, so the copy does not share the joined view with the original.
        oNewClass = Me.MemberwiseClone
        If Not Me.JoinToDBObject Is Nothing Then
            ' The nested Clone repeats this step, so a chain of joined views is copied link by
            ' link.
            oNewClass.JoinToDBObject = Me.JoinToDBObject.Clone
        End If

        Return oNewClass

    End Function

    ''' <summary>
    ''' The numbers are fixed because JoinType is stored and synced as its integer value.
    ''' Renumbering would change how existing rows read back.
    ''' </summary>
    Public Enum eJoinType
        LeftJoin = 0
        InnerJoin = 1
        None = 2
    End Enum

End Class
