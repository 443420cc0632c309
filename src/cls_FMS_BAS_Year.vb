<icsSync.cls_Sync.Table("FMS_BAS_Year", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_FMS_BAS_Year
    Inherits icsSync.cls_Sync

    'ID BIGINT NOT NULL
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Int64

    'Name NVARCHAR(50)  DEFAULT ' ' NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Name As String = ""

    'StartDate DATETIME  DEFAULT (getdate()) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public StartDate As Date

    'EndDate DATETIME  DEFAULT (getdate()) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public EndDate As Date

    'NoOfPeriods INTEGER  DEFAULT ((0)) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public NoOfPeriods As Integer

    'Active INTEGER  DEFAULT ((1)) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Active As Integer

    'LastUpdateUserID BIGINT  DEFAULT ((0)) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public LastUpdateUserID As Int64

    'LastUpdated DATETIME  DEFAULT (getdate()) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

    ' Not a DB Field
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public BAS_Calendar() As cls_FMS_BAS_Calendar

    ''' <summary>
    ''' This field is excluded from sync like BAS_Calendar, so it exists only in memory.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _EndDate_PreviousValue As Date

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Year

        ' This instance is discarded when MemberwiseClone succeeds. It is returned only if cloning
        ' throws.
        Dim typFMS_BAS_Year_Clone = New cls_FMS_BAS_Year

        Try
            ' MemberwiseClone copies every field, including _EndDate_PreviousValue. Array.Clone
            ' then gives the copy its own BAS_Calendar array, but the array still holds the same
            ' cls_FMS_BAS_Calendar objects, so editing an element affects both years.
            typFMS_BAS_Year_Clone = MemberwiseClone()

            With typFMS_BAS_Year_Clone

                If Not IsNothing(BAS_Calendar) Then
                    .BAS_Calendar = BAS_Calendar.Clone
                End If

            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_BAS_Year_Clone

    End Function

End Class
