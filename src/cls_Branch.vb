''' <summary>
''' Holds one branch record. The Table attribute registers it for sync under "Branch", and each
''' Field attribute says whether a member takes part. AddressID is resolved against the Address
''' table by GUID lookup, while ID, Address, Telephone and Email stay out of sync. Clone makes a
''' memberwise copy and then gives the copy its own Address clone and its own Telephone and Email
''' arrays.
''' </summary>
<icsSync.cls_Sync.Table("Branch", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Branch : Inherits icsSync.cls_Sync

#Region "Properties"
    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Code As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public Name As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ContactPerson As String = ""
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")> Public AddressID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Active As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public Notes As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef1 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef2 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef3 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef4 As String = ""
    <icsSync.cls_Sync.Field(Sync:=False)> Public Address As New cls_Address
    <icsSync.cls_Sync.Field(Sync:=False)> Public Telephone() As cls_Telephone
    <icsSync.cls_Sync.Field(Sync:=False)> Public Email() As cls_Email
#End Region

    ''' <summary>
    ''' On an exception, the error is reported and whatever Clone held at that point is returned.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_Branch
        Clone = New cls_Branch
        Try
            Clone = DirectCast(MemberwiseClone, cls_Branch)
            With Clone
                If Not IsNothing(Address) Then .Address = Address.Clone(typConnection)
                ' Array.Clone copies only the array, so the copy's Telephone entries, and likewise
                ' its Email entries on the next line, are the same objects as the original's.
                If Not IsNothing(Telephone) Then .Telephone = DirectCast(Telephone.Clone(), cls_Telephone())
                If Not IsNothing(Email) Then .Email = DirectCast(Email.Clone(), cls_Email())
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
