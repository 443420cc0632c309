' Reads, writes and looks up rows of the TMS_VehicleType table by building SQL text and running it
' through the connector carried in a clsConnectionVars. Reads go from GetTMS_VehicleType to
' GetSQL_TMS_VehicleType, which joins the current language's TMS_VehicleType_ML row, then through
' the connector's GetDataSet into Populate_TMS_VehicleType. Updates run inside one connector
' transaction and pick the base-table statement by language, handing translated text to
' clsVehicleType_ML. Errors are reported through chlHandler.Err_Handler instead of being thrown,
' and the caller gets a default object, False, or a LogCriticalError statement. GetDetails serves
' the AdvancedTextBox lookup interface, resolving an ID or a code to a single record.
Imports System.Data.SqlClient
Imports DBConnector
Imports DBConnector.DBInterface


''' <summary>
''' All data members are Shared and take their connection as a parameter; only GetDetails needs an
''' instance, because the iGetDetails interface requires one.
''' </summary>
Public Class clsVehicleType
    Implements AdvancedTextBox.iGetDetails


#Region "DBStructure Functions"

    ''' <summary>
    ''' Maps row lRow of the first table into a new cls_TMS_VehicleType, column by column. lRow is
    ''' narrowed with CInt, so a value outside the Integer range throws and ends in the Catch below.
    ''' </summary>
    Shared Function Populate_TMS_VehicleType(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_VehicleType
        Dim typTMS_VehicleType As New cls_TMS_VehicleType
        Try
            ' The connector's three-way check separates a failed query (Error) from one that
            ' simply returned no rows (True).
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                                    typConnection.dbcConnector.GetErrorException, _
                                                                    MsgBoxStyle.Critical)
                ' No rows: the new object is returned unfilled, which IsExist_TMS_VehicleType
                ' reads as "not found" through its ID check.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' Only the one requested row is read. An index past the row count throws and
                    ' is handled by the Catch.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' These conversions have no DBNull guard, so a NULL in any of these
                        ' columns throws partway through, and the fields assigned before it stay
                        ' set on the returned object.
                        typTMS_VehicleType.ID = CLng(.Item("ID"))
                        typTMS_VehicleType.Code = .Item("Code").ToString
                        typTMS_VehicleType.Description = .Item("Description").ToString
                        typTMS_VehicleType.Tyres = CInt(.Item("Tyres"))
                        typTMS_VehicleType.Spares = CInt(.Item("Spares"))
                        typTMS_VehicleType.KGCapacity = CDbl(.Item("KGCapacity"))
                        typTMS_VehicleType.CubicCapacity = CDbl(.Item("CubicCapacity"))
                        typTMS_VehicleType.ContainerCapacity = CDbl(.Item("ContainerCapacity"))
                        typTMS_VehicleType.PreTripQuestionSetID = CLng(.Item("PreTripQuestionSetID"))
                        typTMS_VehicleType.PrimeMoverFlag = CInt(.Item("PrimeMoverFlag"))
                        ' Active and CasualFlag are stored as numbers and cast straight to the
                        ' YesNoType enum.
                        typTMS_VehicleType.Active = CType(.Item("Active"), YesNoType)
                        typTMS_VehicleType.EnteredByID = CLng(.Item("EnteredByID"))
                        ' Only the two date columns are null-guarded. On NULL, the property keeps
                        ' whatever default the new object had.
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typTMS_VehicleType.EnteredDate = CDate(.Item("EnteredDate"))
                        End If
                        typTMS_VehicleType.LastUserID = CLng(.Item("LastUserID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typTMS_VehicleType.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typTMS_VehicleType.AverageDistance = CDbl(.Item("AverageDistance"))
                        typTMS_VehicleType.CasualFlag = CType(.Item("CasualFlag"), YesNoType)
                        typTMS_VehicleType.CategoryID = CLng(.Item("CategoryID"))
                        typTMS_VehicleType.ManifestStartQuSetID = CLng(.Item("ManifestStartQuSetID"))
                        typTMS_VehicleType.ManifestCompleteQuSetID = CLng(.Item("ManifestCompleteQuSetID"))
                    End With
            End Select

        Catch ex As Exception
            ' After an error, the partly or wholly unfilled object is still returned, so callers
            ' cannot tell a failure from "not found" by the result alone.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, _
                 MsgBoxStyle.Critical)
        End Try
        Return typTMS_VehicleType
    End Function

    ''' <summary>
    ''' Returns True only when the base-table update, any translation update and the commit all
    ''' succeed. Any False or exception rolls the whole transaction back.
    ''' </summary>
    Public Shared Function UpdateTMS_VehicleType(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            ' Code and Description go to the base table only in display-only multilingual mode or
            ' when the user works in the default language. Otherwise the NonML statement leaves
            ' them out, and the translated text is written by the ML update below.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = clsVehicleType.GetSQL_Update_TMS_VehicleType(typTMS_VehicleType, typConnection)
            Else
                sSQL = clsVehicleType.GetSQL_Update_TMS_VehicleType_NonML(typTMS_VehicleType, typConnection)
            End If

            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturnValue Then
                ' This condition is the exact negation of the one above, so the ML update runs
                ' exactly when the NonML statement was used.
                If Not sysInfo.MultiLingualDisplayOnly And Not (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                    bReturnValue = clsVehicleType_ML.Update_TMS_VehicleType_ML(typTMS_VehicleType, typConnection)
                End If
            End If

            ' Commit is attempted only after both writes succeed. A failed commit also falls into
            ' the rollback below.
            If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction()

            If Not bReturnValue Then
                ' The connector's last exception is what gets reported, since no .NET exception
                ' was raised on this path.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Runs a single INSERT without a transaction. ID is not in the column list, so the object's ID
    ''' is neither written nor filled in by this call.
    ''' </summary>
    Public Shared Function InsertTMS_VehicleType(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = clsVehicleType.GetSQL_Insert_TMS_VehicleType(typTMS_VehicleType, typConnection)
            bReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' The column list and the VALUES list match by position, so adding or moving a column means
    ''' changing both lists in the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_VehicleType(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_VehicleType
                sSQL = " INSERT INTO [TMS_VehicleType] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Tyres] "
                sSQL &= ", [Spares] "
                sSQL &= ", [KGCapacity] "
                sSQL &= ", [CubicCapacity] "
                sSQL &= ", [ContainerCapacity] "
                sSQL &= ", [PreTripQuestionSetID] "
                sSQL &= ", [PrimeMoverFlag] "
                sSQL &= ", [Active] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [AverageDistance] "
                sSQL &= ", [CasualFlag] "
                sSQL &= ", [CategoryID] "
                sSQL &= ", [ManifestStartQuSetID]"
                sSQL &= ", [ManifestCompleteQuSetID]"
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Strings pass through Str2SQL and dates through Date2SQL before being spliced
                ' into the text. Numbers are appended directly.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .Tyres
                sSQL &= ", " & .Spares
                ' Doubles use InvariantCulture so 12.5 is written as 12.5. A comma-decimal culture
                ' would produce 12,5, which the VALUES list would read as two separate values.
                sSQL &= ", " & .KGCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .CubicCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ContainerCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .PreTripQuestionSetID
                sSQL &= ", " & .PrimeMoverFlag
                ' Enum fields such as Active concatenate as their numeric value, matching the
                ' numeric columns read back in Populate_TMS_VehicleType.
                sSQL &= ", " & .Active
                sSQL &= ", " & .EnteredByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", " & .LastUserID
                ' LastUpdated takes the database server's clock, not the object's LastUpdated.
                ' EnteredDate, by contrast, comes from the object.
                sSQL &= ", getdate() "
                sSQL &= ", " & .AverageDistance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .CasualFlag
                sSQL &= ", " & .CategoryID
                sSQL &= ", " & .ManifestStartQuSetID
                sSQL &= ", " & .ManifestCompleteQuSetID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the returned text becomes a call to LogCriticalError naming this method.
            ' A caller that executes it then runs that call instead of a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every column except ID for the row whose ID matches the object, including Code
    ''' and Description in the base table.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_VehicleType(typTMS_VehicleType As cls_TMS_VehicleType, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_VehicleType
                sSQL = " UPDATE [TMS_VehicleType] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Tyres] = " & .Tyres
                sSQL &= ", [Spares] = " & .Spares
                sSQL &= ", [KGCapacity] = " & .KGCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [CubicCapacity] = " & .CubicCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ContainerCapacity] = " & .ContainerCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [PreTripQuestionSetID] = " & .PreTripQuestionSetID
                sSQL &= ", [PrimeMoverFlag] = " & .PrimeMoverFlag
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", [LastUserID] = " & .LastUserID
                ' As in the insert, the update time comes from the server with getdate(), whatever
                ' the object holds.
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [AverageDistance] = " & .AverageDistance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [CasualFlag] = " & .CasualFlag
                sSQL &= ", [CategoryID] = " & .CategoryID
                sSQL &= ", [ManifestStartQuSetID] = " & .ManifestStartQuSetID
                sSQL &= ", [ManifestCompleteQuSetID] = " & .ManifestCompleteQuSetID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' ID is appended bare as a number. An ID that matches no row yields a statement
                ' that changes nothing.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Identical to the full update except that Code and Description are left out, so translated
    ''' text entered in a non-default language does not replace the base-table values.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_VehicleType_NonML(typTMS_VehicleType As cls_TMS_VehicleType, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_VehicleType
                sSQL = " UPDATE [TMS_VehicleType] "
                sSQL &= " SET "
                sSQL &= "  [Tyres] = " & .Tyres
                sSQL &= ", [Spares] = " & .Spares
                sSQL &= ", [KGCapacity] = " & .KGCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [CubicCapacity] = " & .CubicCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ContainerCapacity] = " & .ContainerCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [PreTripQuestionSetID] = " & .PreTripQuestionSetID
                sSQL &= ", [PrimeMoverFlag] = " & .PrimeMoverFlag
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [AverageDistance] = " & .AverageDistance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [CasualFlag] = " & .CasualFlag
                sSQL &= ", [CategoryID] = " & .CategoryID
                sSQL &= ", [ManifestStartQuSetID] = " & .ManifestStartQuSetID
                sSQL &= ", [ManifestCompleteQuSetID] = " & .ManifestCompleteQuSetID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text, keyed solely on ID. Executing it is left to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_VehicleType(typTMS_VehicleType As cls_TMS_VehicleType, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_VehicleType] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_VehicleType.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The language-joined select is wrapped as a derived table aliased TMS_VehicleType. That lets
    ''' sCondition filter on the resolved Code and Description by name, and on
    ''' [TMS_VehicleType].[ID].
    ''' </summary>
    Shared Function GetSQL_TMS_VehicleType(ByVal sCondition As String, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [TMS_VehicleType].[ID] "
            ' Code and Description come from GetSQL_MLField with both table names, so their value
            ' can depend on the joined translation row. Every other column is read from the base
            ' table.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TMS_VehicleType", "TMS_VehicleType_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "TMS_VehicleType", "TMS_VehicleType_ML", "Description")
            sSQL &= ", [TMS_VehicleType].[Tyres] "
            sSQL &= ", [TMS_VehicleType].[Spares] "
            sSQL &= ", [TMS_VehicleType].[KGCapacity] "
            sSQL &= ", [TMS_VehicleType].[CubicCapacity] "
            sSQL &= ", [TMS_VehicleType].[ContainerCapacity] "
            sSQL &= ", [TMS_VehicleType].[PreTripQuestionSetID] "
            sSQL &= ", [TMS_VehicleType].[PrimeMoverFlag] "
            sSQL &= ", [TMS_VehicleType].[Active] "
            sSQL &= ", [TMS_VehicleType].[EnteredByID] "
            sSQL &= ", [TMS_VehicleType].[EnteredDate] "
            sSQL &= ", [TMS_VehicleType].[LastUserID] "
            sSQL &= ", [TMS_VehicleType].[LastUpdated] "
            sSQL &= ", [TMS_VehicleType].[AverageDistance] "
            sSQL &= ", [TMS_VehicleType].[CasualFlag] "
            sSQL &= ", [TMS_VehicleType].[CategoryID] "
            sSQL &= ", [TMS_VehicleType].[ManifestStartQuSetID] "
            sSQL &= ", [TMS_VehicleType].[ManifestCompleteQuSetID] "
            sSQL &= " FROM [TMS_VehicleType] "
            ' A LEFT JOIN with the language test inside ON keeps vehicle types that lack a
            ' translation for the current language. Putting the test in WHERE would drop them.
            sSQL &= " LEFT JOIN TMS_VehicleType_ML ON (TMS_VehicleType_ML.VehicleTypeID = TMS_VehicleType.ID"
            sSQL &= " AND TMS_VehicleType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " ) AS TMS_VehicleType "

            ' sCondition is appended verbatim and must begin with its own keyword, e.g. " WHERE
            ' [ID] = 5". An empty string returns every row.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" from the Long and passes it to the String overload, which does the
    ''' query and mapping.
    ''' </summary>
    Shared Function GetTMS_VehicleType(ByVal lTMS_VehicleTypeID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_VehicleType
        Dim typTMS_VehicleType As New cls_TMS_VehicleType
        Try
            typTMS_VehicleType = GetTMS_VehicleType(" WHERE [ID] = " & lTMS_VehicleTypeID, _
                                              typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, _
                                                            MsgBoxStyle.Critical)
        End Try
        Return typTMS_VehicleType
    End Function

    ''' <summary>
    ''' Maps only row 0, so a clause that matches several rows returns the first one the database
    ''' happens to return. No match returns the unfilled object.
    ''' </summary>
    Shared Function GetTMS_VehicleType(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_VehicleType
        Dim typTMS_VehicleType As New cls_TMS_VehicleType
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_VehicleType(sSearchClause, typConnection)
            typTMS_VehicleType = Populate_TMS_VehicleType(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, _
                                                    MsgBoxStyle.Critical)
        End Try
        Return typTMS_VehicleType
    End Function

    ''' <summary>
    ''' Tells whether another row already uses sCode, skipping the row with ID lExceptID. When
    ''' editing ID 7 with code R1, the query is Code = 'R1' AND ID &lt;&gt; 7, so the record does
    ''' not collide with itself.
    ''' </summary>
    Shared Function IsExist_TMS_VehicleType(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts False and stays False on no match or on an error.
        Dim bIsExist As Boolean
        Try
            ' Code here is the language-resolved column from the derived table, and a match counts
            ' only when the returned ID is above zero.
            If GetTMS_VehicleType(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) _
                                  & " AND [TMS_VehicleType].[ID] <> " & lExceptID, _
                                  typConnection).ID > 0 Then bIsExist = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, _
                                                    MsgBoxStyle.Critical)
        End Try
        Return bIsExist
    End Function

#End Region

#Region "iGetDetails"

    ''' <summary>
    ''' Resolves a lookup box entry to one vehicle type. On success it writes the stored ID, Code
    ''' and Description back through the ByRef parameters and returns True; otherwise it returns
    ''' False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            '------------------------------------------------------------------------------------------------------------------------
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim typConnection As clsConnectionVars

            ' A fresh parameter object and connection bundle are built from chlHandler on every
            ' call. No connection state is kept on the instance.
            Dim typManageParameters As New ManageParameters.clsManageParameters
            typManageParameters.CentralHandler = chlHandler
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject,
                                                                    typManageParameters)

            sSQL &= " SELECT "
            ' For non-ID searches the select is wrapped as a derived table so Code can be filtered
            ' by its resolved name. TOP 2 is enough to tell one match from several.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= " TOP 2 * FROM (SELECT "
            End If

            sSQL &= "  [TMS_VehicleType].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TMS_VehicleType", "TMS_VehicleType_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "TMS_VehicleType", "TMS_VehicleType_ML", "Description")
            sSQL &= ", [TMS_VehicleType].[Active] "
            sSQL &= " FROM [TMS_VehicleType] "
            sSQL &= " LEFT JOIN TMS_VehicleType_ML ON (TMS_VehicleType_ML.VehicleTypeID = TMS_VehicleType.ID"
            sSQL &= " AND TMS_VehicleType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            ' Lookup by ID applies no Active filter, so an inactive record can still be shown by
            ' its ID. Code searches below match active records only.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [TMS_VehicleType].[ID] = " & lID
            Else
                sSQL &= ") AS TMS_VehicleType WHERE "

                ' Code is the only search field that adds a condition here.
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " Code = " & typConnection.dbcConnector.Str2SQL(sCode)

                End Select

                ' Active is compared with the numeric value of YesNoType.Yes, the same form the
                ' insert and update statements write.
                sSQL &= " AND Active = " & CInt(YesNoType.Yes)
            End If


            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A query failure is reported and returns False. An empty result returns False without
            ' a message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                                     typConnection.dbcConnector.GetErrorException, _
                                                                     MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0)
                        ' Two rows mean the code is ambiguous, so False is returned and the ByRef
                        ' parameters are left as the caller passed them.
                        If .Rows.Count > 1 Then
                            Return False
                        Else
                            ' On a single match, the caller's typed code is replaced by the
                            ' stored, language-resolved code.
                            sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                            sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
                            lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                            Return True
                        End If
                    End With
            End Select
        Catch ex As Exception
            ' Exceptions are reported through chlHandler directly, because typConnection may not
            ' have been built yet. Execution then falls through to Return False.
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, _
                                    MsgBoxStyle.Critical)
        End Try
        '------------------------------------------------------------------------------------------------------------------------
        Return False

    End Function

#End Region

End Class
