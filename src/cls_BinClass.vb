' Maps rows of the WMS_BinClass table to and from cls_WMS_BinClass objects and builds the SQL text
' used to select, insert, update and delete them. Reads flow from GetWMS_BinClass through
' GetSQL_WMS_BinClass and GetDataSet into Populate_WMS_BinClass. Writes flow from
' InsertWMS_BinClass or UpdateWMS_BinClass through the matching GetSQL builder into ExecSQL. Every
' method catches its own exceptions and reports them to the connection's handler, so callers get a
' default object, False, True or a logging statement instead of an exception. GetDetails serves
' iGetDetails lookups by ID, code or description and accepts only a single match.
Imports icsSync
Imports System.Reflection
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports CommonLibrary
Imports DBConnector

Public Class clsBinClass
    Implements iGetDetails

#Region "WMS_BinClass Functions"

    ''' <summary>
    ''' Copies row lRow of the first table into a new object, reading each column by name. When the
    ''' dataset is empty, nothing is copied and the object keeps its field defaults (ID 0, empty
    ''' strings, Active 1). Callers can therefore tell "not found" only by checking for ID = 0. lRow
    ''' defaults to 0, the first row, and is converted with CInt, so it must fit in an Integer.
    ''' </summary>
    Public Shared Function Populate_WMS_BinClass(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_WMS_BinClass
        Dim typWMS_BinClass As New cls_WMS_BinClass

        Try
            ' This Select has no branch for the True (empty) result, so an empty dataset falls
            ' through without any report.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' lRow must be below the row count; otherwise the exception goes to the Catch
                    ' and the default object is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Columns other than Code, Description, Notes and LastUpdated are assigned
                        ' directly. A DBNull in any of them throws an invalid cast, which ends
                        ' copying there and leaves the remaining fields at their defaults.
                        typWMS_BinClass.ID = .Item("ID")
                        typWMS_BinClass.BinTypeID = .Item("BinTypeID")
                        typWMS_BinClass.Length = .Item("Length")
                        typWMS_BinClass.Width = .Item("Width")
                        typWMS_BinClass.Height = .Item("Height")
                        typWMS_BinClass.Volume = .Item("Volume")
                        typWMS_BinClass.Weight = .Item("Weight")
                        ' The stored integer is converted into the YesNoType field, so the column
                        ' holds the enum's numeric value. The same applies to WarnNotEmpty.
                        typWMS_BinClass.Warning = CInt(.Item("Warning"))
                        typWMS_BinClass.MaxVolumeFillPercent = .Item("MaxVolumeFillPercent")
                        typWMS_BinClass.MaxWeightFillPercent = .Item("MaxWeightFillPercent")
                        typWMS_BinClass.VolumeWarning = .Item("VolumeWarning")
                        typWMS_BinClass.WeightWarning = .Item("WeightWarning")
                        typWMS_BinClass.TemperatureZoneID = .Item("TemperatureZoneID")
                        typWMS_BinClass.AccessRatingID = .Item("AccessRatingID")
                        typWMS_BinClass.DGClassID = .Item("DGClassID")
                        ' ToString turns a DBNull into an empty string, so these three text
                        ' columns may be null without failing.
                        typWMS_BinClass.Code = .Item("Code").ToString
                        typWMS_BinClass.Description = .Item("Description").ToString
                        typWMS_BinClass.Notes = .Item("Notes").ToString
                        typWMS_BinClass.Active = .Item("Active")
                        ' When the column is null, LastUpdated keeps the Date default value.
                        If Not IsDBNull(.Item("LastUpdated")) Then typWMS_BinClass.LastUpdated = .Item("LastUpdated")
                        typWMS_BinClass.MaximumProducts = .Item("MaximumProducts")
                        typWMS_BinClass.StorageType = .Item("StorageType")
                        typWMS_BinClass.WarnNotEmpty = CInt(.Item("WarnNotEmpty"))
                    End With
            End Select

        Catch ex As Exception
            ' After an error the partly filled object is still returned, not Nothing.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_BinClass

    End Function

    ''' <summary>
    ''' Builds the UPDATE through GetSQL_Update_WMS_BinClass and runs it, returning ExecSQL's
    ''' result. If building failed, the text received is the LogCriticalError statement, and that
    ''' statement is what gets executed.
    ''' </summary>
    Public Shared Function UpdateWMS_BinClass(typWMS_BinClass As cls_WMS_BinClass, typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim SQL As String = ""

            SQL = GetSQL_Update_WMS_BinClass(typWMS_BinClass, typConnection)

            ' The error detail is read from GetErrorException immediately after a failed ExecSQL,
            ' before any other database call can replace it.
            bSuccess = typConnection.dbcConnector.ExecSQL(SQL)
            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds and runs the INSERT, following the same pattern as the update. The new row's ID is
    ''' not read back, so the object's ID field stays as it was.
    ''' </summary>
    Public Shared Function InsertWMS_BinClass(typWMS_BinClass As cls_WMS_BinClass, typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim SQL As String = ""

            SQL = GetSQL_Insert_WMS_BinClass(typWMS_BinClass, typConnection)

            bSuccess = typConnection.dbcConnector.ExecSQL(SQL)
            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Produces an INSERT covering 22 columns, every column except ID. The column list and the
    ''' VALUES list must stay in the same order and have the same count. Doubles are formatted with
    ''' InvariantCulture so the decimal separator is always a dot. For example, 1.5 stays "1.5"
    ''' rather than "1,5", which SQL would read as two values. Long and Integer fields are
    ''' concatenated directly, and strings go through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_BinClass(typWMS_BinClass As cls_WMS_BinClass, typConnection As clsConnectionVars) As String
        Dim SQL As String = ""

        Try
            With typWMS_BinClass
                SQL = " INSERT INTO [WMS_BinClass] "
                SQL &= " ( "
                SQL &= "  [BinTypeID] "
                SQL &= ", [Length] "
                SQL &= ", [Width] "
                SQL &= ", [Height] "
                SQL &= ", [Volume] "
                SQL &= ", [Weight] "
                SQL &= ", [Warning] "
                SQL &= ", [MaxVolumeFillPercent] "
                SQL &= ", [MaxWeightFillPercent] "
                SQL &= ", [VolumeWarning] "
                SQL &= ", [WeightWarning] "
                SQL &= ", [TemperatureZoneID] "
                SQL &= ", [AccessRatingID] "
                SQL &= ", [DGClassID] "
                SQL &= ", [Code] "
                SQL &= ", [Description] "
                SQL &= ", [Notes] "
                SQL &= ", [Active] "
                SQL &= ", [LastUpdated] "
                SQL &= ", [MaximumProducts] "
                SQL &= ", [StorageType] "
                SQL &= ", [WarnNotEmpty] "
                SQL &= " ) "
                SQL &= " VALUES "
                SQL &= " ( "
                SQL &= "  " & .BinTypeID
                SQL &= ", " & .Length.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .Width.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .Height.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .Volume.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .Weight.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' CInt writes the enum's number, not its name, matching how Populate_WMS_BinClass
                ' reads it back.
                SQL &= ", " & CInt(.Warning)
                SQL &= ", " & .MaxVolumeFillPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .MaxWeightFillPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .VolumeWarning.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .WeightWarning.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", " & .TemperatureZoneID
                SQL &= ", " & .AccessRatingID
                SQL &= ", " & .DGClassID
                SQL &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
                SQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                SQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                SQL &= ", " & .Active
                ' LastUpdated comes from the server clock through getdate(); the object's
                ' LastUpdated value is ignored.
                SQL &= ", getdate() "
                SQL &= ", " & .MaximumProducts
                SQL &= ", " & .StorageType
                SQL &= ", " & CInt(.WarnNotEmpty)
                SQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller receives a statement that calls LogCriticalError with this
            ' method's name, not an empty or partial string.
            SQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQL

    End Function

    ''' <summary>
    ''' Sets every column except ID and selects the row by ID. An object whose ID is still 0, as
    ''' returned for a missing row, updates only a row with ID 0 if one exists. Number and string
    ''' formatting follow the same rules as the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_BinClass(typWMS_BinClass As cls_WMS_BinClass, typConnection As clsConnectionVars) As String
        Dim SQL As String = ""

        Try
            With typWMS_BinClass
                SQL = " UPDATE [WMS_BinClass] "
                SQL &= " SET "
                SQL &= "  [BinTypeID] = " & .BinTypeID
                SQL &= ", [Length] = " & .Length.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [Width] = " & .Width.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [Height] = " & .Height.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [Volume] = " & .Volume.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [Weight] = " & .Weight.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [Warning] = " & CInt(.Warning)
                SQL &= ", [MaxVolumeFillPercent] = " & .MaxVolumeFillPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [MaxWeightFillPercent] = " & .MaxWeightFillPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [VolumeWarning] = " & .VolumeWarning.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [WeightWarning] = " & .WeightWarning.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQL &= ", [TemperatureZoneID] = " & .TemperatureZoneID
                SQL &= ", [AccessRatingID] = " & .AccessRatingID
                SQL &= ", [DGClassID] = " & .DGClassID
                SQL &= ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                SQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                SQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                SQL &= ", [Active] = " & .Active
                ' The server time replaces LastUpdated on every update, whatever the object holds.
                SQL &= ", [LastUpdated] = getdate() "
                SQL &= ", [MaximumProducts] = " & .MaximumProducts
                SQL &= ", [StorageType] = " & .StorageType
                SQL &= ", [WarnNotEmpty] = " & CInt(.WarnNotEmpty)
                SQL &= " WHERE "
                SQL &= " [ID] "
                SQL &= " = "
                SQL &= .ID
            End With

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQL

    End Function

    ''' <summary>
    ''' Only ID is used to target the row; the other fields of the object are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_BinClass(typWMS_BinClass As cls_WMS_BinClass, typConnection As clsConnectionVars) As String
        Dim SQL As String = ""

        Try
            SQL = " DELETE [WMS_BinClass] "
            SQL &= " WHERE "
            SQL &= " [ID] = " & typWMS_BinClass.ID

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the SELECT for all columns that Populate_WMS_BinClass reads by name. sCondition is
    ''' appended verbatim straight after the FROM clause, so it needs a leading space and its own
    ''' keyword, for example " WHERE [ID] = 5". Passing an empty condition returns every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_BinClass(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim SQL As String = ""

        Try
            SQL = " SELECT "
            SQL &= "  [ID] "
            SQL &= ", [BinTypeID] "
            SQL &= ", [Length] "
            SQL &= ", [Width] "
            SQL &= ", [Height] "
            SQL &= ", [Volume] "
            SQL &= ", [Weight] "
            SQL &= ", [Warning] "
            SQL &= ", [MaxVolumeFillPercent] "
            SQL &= ", [MaxWeightFillPercent] "
            SQL &= ", [VolumeWarning] "
            SQL &= ", [WeightWarning] "
            SQL &= ", [TemperatureZoneID] "
            SQL &= ", [AccessRatingID] "
            SQL &= ", [DGClassID] "
            SQL &= ", [Code] "
            SQL &= ", [Description] "
            SQL &= ", [Notes] "
            SQL &= ", [Active] "
            SQL &= ", [LastUpdated] "
            SQL &= ", [MaximumProducts] "
            SQL &= ", [StorageType] "
            SQL &= ", [WarnNotEmpty] "
            SQL &= " FROM [WMS_BinClass] "
            SQL &= sCondition

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQL
    End Function

    ''' <summary>
    ''' Returns True when some row other than lExceptID already has the code sCode. The default
    ''' lExceptID of 0 excludes only a row with ID 0. Errors also return True, so a failed check
    ''' reads the same as a duplicate.
    ''' </summary>
    Public Shared Function IsExist_BinClass(sCode As String, typConnection As clsConnectionVars, _
            Optional lExceptID As Long = 0) As Boolean

        Try
            Dim SQL As String = ""
            Dim sCondition As String = ""

            sCondition = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            ' When editing an existing record, pass its own ID here so that its current code does
            ' not count as a duplicate of itself.
            sCondition &= " AND ID <> " & lExceptID

            SQL = GetSQL_WMS_BinClass(typConnection, sCondition)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(SQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    ' False from DatasetIsEmpty means at least one other row has this code.
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, so a failed check again reports that the code exists.
        Return True

    End Function

    ''' <summary>
    ''' Convenience overload that turns the ID into a WHERE clause for the search-clause overload.
    ''' </summary>
    Public Shared Function GetWMS_BinClass(lWMS_BinClassID As Long, typConnection As clsConnectionVars) As cls_WMS_BinClass
        Dim typWMS_BinClass As New cls_WMS_BinClass
        Try
            typWMS_BinClass = GetWMS_BinClass(" WHERE [ID] = " & lWMS_BinClassID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_BinClass
    End Function

    ''' <summary>
    ''' sSearchClause is passed unchanged to GetSQL_WMS_BinClass. Only the first row of the result
    ''' is used, even when several rows match.
    ''' </summary>
    Public Shared Function GetWMS_BinClass(sSearchClause As String, typConnection As clsConnectionVars) As cls_WMS_BinClass
        Dim typWMS_BinClass As New cls_WMS_BinClass

        Try
            Dim SQL As String = ""

            SQL = GetSQL_WMS_BinClass(typConnection, sSearchClause)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(SQL)
            typWMS_BinClass = Populate_WMS_BinClass(dtsDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_BinClass
    End Function

    ''' <summary>
    ''' Resolves a bin class by ID, by code or by description, and fills the ByRef lID, sCode and
    ''' sDescription on success. Searches that are not by ID wrap the query in "SELECT TOP 2" so
    ''' that an ambiguous match can be detected without fetching every row.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            If eSearch <> eSearchField.ID Then
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "   [ID] "
            sSQL = sSQL & "  ,[BinTypeID] "
            sSQL = sSQL & "  ,[Code] "
            sSQL = sSQL & "  ,[Description] "
            sSQL = sSQL & " FROM [WMS_BinClass] "

            ' An ID search uses the plain query with no TOP wrapper and no BinTypeID filter.
            If eSearch = eSearchField.ID Then
                sSQL = sSQL & " WHERE [ID] = " & lID
            Else
                ' The alias lets the outer WHERE refer to the inner query's columns as if it were
                ' the table.
                sSQL = sSQL & " ) As [WMS_BinClass] "
                sSQL = sSQL & " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case eSearchField.Description
                        sSQL = sSQL & " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' Val reads the leading number, so empty, "0" or non-numeric text adds no filter,
                ' while "12abc" filters on BinTypeID 12. For example, if code "A1" exists under
                ' two bin types, it matches two rows without a filter but only one when sSearch2
                ' is "3".
                If Val(sSearch2) > 0 Then
                    sSQL = sSQL & " AND BinTypeID = " & CLng(Val(sSearch2))
                End If

            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' Two rows mean the search was ambiguous; the function returns False and
                    ' leaves the ByRef outputs unchanged.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False

                    ' All three values are read into locals before any ByRef parameter is
                    ' assigned. If one read fails, such as a DBNull that cannot convert to String,
                    ' the Catch returns False with the caller's values untouched.
                    Dim sNewCode As String = dtsDataset.Tables(0).Rows(0)("Code")
                    Dim sNewDescription As String = dtsDataset.Tables(0).Rows(0)("Description")
                    Dim lNewID As Long = dtsDataset.Tables(0).Rows(0)("ID")
                    sCode = sNewCode
                    sDescription = sNewDescription
                    lID = lNewID
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

#End Region

End Class


#Region "cls_WMS_BinClass"

''' <summary>
''' The class attribute ties the class to the WMS_BinClass table for cls_Sync handling. Each field's
''' Field attribute records whether that field takes part (Sync). The four fields referring to other
''' records also carry a GUIDLookup into PARAM, with their DependantClass name.
''' </summary>
<cls_Sync.Table("WMS_BinClass", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_BinClass
    Inherits cls_Sync
    ''' <summary>
    ''' ID is the only field marked Sync:=False. It is the key used by update, delete and the ID
    ''' lookups, and insert never writes it.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.WMS_BIN_LOCATION_TYPE")> Public BinTypeID As Long
    <Field(Sync:=True)> Public Length As Double
    <Field(Sync:=True)> Public Width As Double
    <Field(Sync:=True)> Public Height As Double
    <Field(Sync:=True)> Public Volume As Double
    <Field(Sync:=True)> Public Weight As Double
    ''' <summary>
    ''' A new object defaults to Warning No, WarnNotEmpty No and Active 1. An unsaved or missing
    ''' record therefore reads as active with no warnings.
    ''' </summary>
    <Field(Sync:=True)> Public Warning As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public VolumeWarning As Double
    <Field(Sync:=True)> Public WeightWarning As Double
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TEMPERATURE_ZONE")> Public TemperatureZoneID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BIN_ACCESS")> Public AccessRatingID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DG_CLASS")> Public DGClassID As Long
    <Field(Sync:=True)> Public Code As String = ""
    <Field(Sync:=True)> Public Description As String = ""
    <Field(Sync:=True)> Public Notes As String = ""
    <Field(Sync:=True)> Public Active As Integer = 1
    ''' <summary>
    ''' Insert and update both write the server's getdate() for this column, so this value only
    ''' reflects what was last read from the database.
    ''' </summary>
    <Field(Sync:=True)> Public LastUpdated As Date
    <Field(Sync:=True)> Public MaximumProducts As Integer
    <Field(Sync:=True)> Public MaxVolumeFillPercent As Double
    <Field(Sync:=True)> Public MaxWeightFillPercent As Double
    <Field(Sync:=True)> Public StorageType As Integer
    <Field(Sync:=True)> Public WarnNotEmpty As YesNoType = YesNoType.No
End Class

#End Region
