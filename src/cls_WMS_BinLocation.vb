' Stores bin locations and their text per language. clsBinLocation_ML builds and runs SQL for the
' WMS_BinLocation_ML table, which holds a Code and Description per bin ID and LanguageID.
' cls_WMS_BinLocation is the bin record, and its attributes mark which of its fields take part in
' sync. Update_WMS_BinLocation_ML first checks through IsExist_WMS_BinLocation_ML whether a row
' exists for the bin and the handler's current language, then runs either the UPDATE text or the
' INSERT text. Every builder reads CurrentLanguageID from the same handler, so the check and the
' write address the same row.
Imports System.Reflection
Imports icsSync
Imports ICS_Security

Public Class clsBinLocation_ML

    ''' <summary>
    ''' Text values go through Str2SQL, while LanguageID and the bin's ID are concatenated as
    ''' numbers. The bin's ID must already be set, because it becomes WMS_BinLocationID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_BinLocation_ML( _
                                                            ByVal typWMS_BinLocation As cls_WMS_BinLocation, _
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_BinLocation
                sSQL = " INSERT INTO [WMS_BinLocation_ML] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [LanguageID] "
                sSQL += ", [WMS_BinLocationID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL += ", " & .ID
                sSQL += " ) "
            End With

        Catch ex As Exception
            ' The returned text is still an executable statement, so a caller such as
            ' Update_WMS_BinLocation_ML runs this logging call instead of a partial INSERT; the
            ' UPDATE and SELECT builders do the same.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The SET clause assigns LanguageID and WMS_BinLocationID the same values that the WHERE
    ''' clause matches, so in effect only Code and Description change on the matched row.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_BinLocation_ML( _
                                                            ByVal typWMS_BinLocation As cls_WMS_BinLocation, _
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_BinLocation
                sSQL = " UPDATE [WMS_BinLocation_ML] "
                sSQL += " SET "
                sSQL += " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                sSQL += " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
                sSQL += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ", "
                sSQL += " [WMS_BinLocationID] = " & .ID & " "
                sSQL += " WHERE "
                sSQL += " [WMS_BinLocationID] "
                sSQL += " = "
                sSQL += CStr(.ID)
                sSQL += " AND "
                sSQL += " [LanguageID] = "
                sSQL += CStr(typConnection.chlHandler.Language.CurrentLanguageID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim, so it must carry its own leading space and WHERE keyword;
    ''' the default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_BinLocation_ML( _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += ", [LanguageID] "
            sSQL += ", [WMS_BinLocationID] "
            sSQL += " FROM [WMS_BinLocation_ML] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns True only when ExecTransaction succeeds; a failed execution is reported with the
    ''' connector's stored exception. A lookup error in IsExist_WMS_BinLocation_ML comes back as no
    ''' row, so an error there leads to an INSERT attempt.
    ''' </summary>
    Public Shared Function Update_WMS_BinLocation_ML( _
                                            ByVal typWMS_BinLocation As cls_WMS_BinLocation, _
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnRetValue As Boolean = False

        Try

            Dim sSQL As String = ""
            If IsExist_WMS_BinLocation_ML(typWMS_BinLocation.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQL = GetSQL_Update_WMS_BinLocation_ML(typWMS_BinLocation, typConnection)
            Else
                sSQL = GetSQL_Insert_WMS_BinLocation_ML(typWMS_BinLocation, typConnection)
            End If

            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                blnRetValue = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRetValue

    End Function

    Public Shared Function IsExist_WMS_BinLocation_ML( _
                                        ByVal lWMS_BinLocationID As Long, _
                                        ByVal iLanguageID As Integer, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnRetValue As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_BinLocation_ML(typConnection, _
                            " WHERE [WMS_BinLocationID] = " & lWMS_BinLocationID & " AND [LanguageID] = " & iLanguageID)
            Dim myDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty answers in three states: True means no matching row, False means at
            ' least one row, and Error is reported and treated as absent. An exception also ends
            ' in False, through blnRetValue.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(myDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRetValue

    End Function

End Class

''' <summary>
''' The Table attribute names WMS_BinLocation with IsSync set and the given sync type, and ID is the
''' only field marked Sync:=False.
''' </summary>
<cls_Sync.Table("WMS_BinLocation", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_WMS_BinLocation
    Inherits cls_Sync

    <Field(Sync:=False)> _
    Public ID As Long

    ''' <summary>
    ''' Each field with GUIDLookup:=True names a lookup table and a dependent class; WarehouseID is
    ''' the only one that also sets a FilterName.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookupTable:="WMS_Warehouse", GUIDLookup:=True, FilterName:="WarehouseId")> _
    Public WarehouseID As Long

    <Field(Sync:=True)> _
    Public Code As String = ""

    <Field(Sync:=True)> _
    Public Description As String = ""

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinClass", GUIDLookupTable:="WMS_BinClass", GUIDLookup:=True)> _
    Public BinClassID As Long

    ''' <summary>
    ''' Fields whose lookup table is PARAM give a Param. entry as DependantClass, rather than a
    ''' DBStructure class.
    ''' </summary>
    <Field(GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.WMS_BIN_LOCATION_TYPE", Sync:=True)> _
    Public BinTypeID As Long

    <Field(Sync:=True)> _
    Public Aisle As Integer

    <Field(Sync:=True)> _
    Public Bay As Integer

    <Field(Sync:=True)> _
    Public Height As Integer

    <Field(Sync:=True)> _
    Public Length As Double

    <Field(Sync:=True)> _
    Public Width As Double

    <Field(Sync:=True)> _
    Public HeightDim As Double

    <Field(Sync:=True)> _
    Public Weight As Double

    <Field(Sync:=True)> _
    Public VolumeUse As Double

    <Field(Sync:=True)> _
    Public WeightUse As Double

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_WHArea", GUIDLookupTable:="WMS_WHArea", GUIDLookup:=True)> _
    Public WHAreaID As Long

    <Field(GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BIN_ACCESS", Sync:=True)> _
    Public AccessRatingID As Long

    <Field(GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TEMPERATURE_ZONE", Sync:=True)> _
    Public TemperatureZoneID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")> _
    Public PrincipalID As Long

    <Field(GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DG_CLASS", Sync:=True)> _
    Public DGClassID As Long

    <Field(GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.RMS_CARRIAGETYPE", Sync:=True)> _
    Public RMS_CarriageID As Long

    ''' <summary>
    ''' A new bin starts with Active at 1 and, further down, PickfaceFlag at 0.
    ''' </summary>
    <Field(Sync:=True)> _
    Public Active As Integer = 1

    <Field(Sync:=True)> _
    Public LastUpdated As Date

    <Field(Sync:=True)> _
    Public PickSequenceNo As Integer

    <Field(Sync:=True)> _
    Public QuantityUse As Double

    <Field(Sync:=True)> _
    Public StorageType As Integer

    <Field(Sync:=True)> _
    Public PickfaceFlag As DBConnector.YesNoType = 0

End Class
