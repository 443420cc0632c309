' Maps rows of the TMS_TyreType table to and from cls_TMS_TyreType objects through the connector
' held in a clsConnectionVars. Reads go from GetTMS_TyreType to GetSQL_TMS_TyreType, which builds
' the SELECT, then to GetDataSet, then to Populate_TMS_TyreType, which copies row fields, and
' finally to PopulateManufacturer, which adds the manufacturer code and description from the
' parameter list. Writes build an INSERT or UPDATE string with the matching GetSQL_ function and
' run it with ExecSQL. Every method catches its own exceptions and passes them to the connection's
' Err_Handler instead of rethrowing, so callers see failure only through a False result or a
' default object.
Imports DBConnector
Imports ICS_Enums.Enums
Imports CentralHandlerLibrary.Handler

Public Class clsTyreType
    ''' <summary>
    ''' Looks up ManufacturerID in the "TYRE_MANUFACTURER" parameter group and copies its Code and
    ''' Description into the object's underscore fields, which the insert and update SQL never
    ''' write. If the lookup yields no parameter object, reading its members throws, the error goes
    ''' to Err_Handler, and both fields keep their previous values.
    ''' </summary>
    Public Shared Sub PopulateManufacturer(ByVal typTyreType As cls_TMS_TyreType, ByVal typConnection As clsConnectionVars)
        Try
            Dim typTyreManufacturer As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("TYRE_MANUFACTURER", typTyreType.ManufacturerID)
            typTyreType._ManufacturerCode = typTyreManufacturer.Code
            typTyreType._ManufacturerDescription = typTyreManufacturer.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#Region "TMS_TyreType"
    ''' <summary>
    ''' Builds one object from row lRow of the first table, which defaults to the first row.
    ''' DatasetIsEmpty gives a three-way result: Error reports the connector's last exception, False
    ''' (rows present) copies the row, and True (no rows) matches no case. In the True case a new
    ''' unfilled object is returned. An lRow past the last row throws, is reported, and also returns
    ''' that unfilled object.
    ''' </summary>
    Public Shared Function Populate_TMS_TyreType(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_TyreType
        Dim typTMS_TyreType As New cls_TMS_TyreType
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Text columns go through ToString, which turns a database null into an empty
                    ' string. The other columns are assigned as they stand, so a null in any of
                    ' them fails the conversion, jumps to the catch, and returns an object filled
                    ' only up to that column.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_TyreType.ID = .Item("ID")
                        typTMS_TyreType.Code = .Item("Code").ToString
                        typTMS_TyreType.Description = .Item("Description").ToString
                        typTMS_TyreType.ManufacturerID = .Item("ManufacturerID")
                        typTMS_TyreType.TyreSize = .Item("TyreSize").ToString
                        typTMS_TyreType.Width = .Item("Width").ToString
                        typTMS_TyreType.RimSize = .Item("RimSize").ToString
                        typTMS_TyreType.Ply = .Item("Ply")
                        typTMS_TyreType.Specifications = .Item("Specifications").ToString
                        typTMS_TyreType.MaxLoad = .Item("MaxLoad").ToString
                        typTMS_TyreType.TreadDepthNew = .Item("TreadDepthNew")
                        typTMS_TyreType.TreadDepthRenew = .Item("TreadDepthRenew")
                        typTMS_TyreType.TreadPattern = .Item("TreadPattern").ToString
                        typTMS_TyreType.Cost = .Item("Cost")
                        typTMS_TyreType.RecPressure = .Item("RecPressure")
                        typTMS_TyreType.RecNumRetreads = .Item("RecNumRetreads")
                        typTMS_TyreType.RotationInterval = .Item("RotationInterval")
                        typTMS_TyreType.ProposedCaseKMs = .Item("ProposedCaseKMs")
                        typTMS_TyreType.ProposedNewKMs = .Item("ProposedNewKMs")
                        typTMS_TyreType.ProposedRetreadKMs = .Item("ProposedRetreadKMs")
                        typTMS_TyreType.Active = .Item("Active")
                        ' Only LastUpdated is checked for null, so a missing date leaves the field
                        ' at its default instead of aborting the copy.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typTMS_TyreType.LastUpdated = .Item("LastUpdated")
                        End If
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_TyreType
    End Function
    ''' <summary>
    ''' Returns True only when ExecSQL reports success for the UPDATE string. A failed execution
    ''' reports the connector's stored exception and leaves the result False, as does any thrown
    ''' exception. If the builder failed, the string executed is its EXEC LogCriticalError fallback,
    ''' and that call's outcome decides the result.
    ''' </summary>
    Public Shared Function UpdateTMS_TyreType(ByVal typTMS_TyreType As cls_TMS_TyreType, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateTMS_TyreType = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_TyreType(typTMS_TyreType, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateTMS_TyreType = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as the update but with the INSERT string; the result is True only when ExecSQL
    ''' succeeds.
    ''' </summary>
    Public Shared Function InsertTMS_TyreType(ByVal typTMS_TyreType As cls_TMS_TyreType, ByVal typConnection As clsConnectionVars) As Boolean
        InsertTMS_TyreType = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_TyreType(typTMS_TyreType, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertTMS_TyreType = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' The column list and the VALUES list are built in the same order and must stay aligned, so a
    ''' new column has to go in at the same position in both halves. ID is left out, so the object's
    ''' ID is never written. Text fields pass through Str2SQL and LastUpdated through Date2SQL. The
    ''' rest are concatenated as they stand and rely on their string form being valid SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TyreType(ByVal typTMS_TyreType As cls_TMS_TyreType, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_TyreType = ""
        Try
            With typTMS_TyreType
                GetSQL_Insert_TMS_TyreType = " INSERT INTO [TMS_TyreType] "
                GetSQL_Insert_TMS_TyreType &= " ( "
                GetSQL_Insert_TMS_TyreType &= "  [Code] "
                GetSQL_Insert_TMS_TyreType &= ", [Description] "
                GetSQL_Insert_TMS_TyreType &= ", [ManufacturerID] "
                GetSQL_Insert_TMS_TyreType &= ", [TyreSize] "
                GetSQL_Insert_TMS_TyreType &= ", [Width] "
                GetSQL_Insert_TMS_TyreType &= ", [RimSize] "
                GetSQL_Insert_TMS_TyreType &= ", [Ply] "
                GetSQL_Insert_TMS_TyreType &= ", [Specifications] "
                GetSQL_Insert_TMS_TyreType &= ", [MaxLoad] "
                GetSQL_Insert_TMS_TyreType &= ", [TreadDepthNew] "
                GetSQL_Insert_TMS_TyreType &= ", [TreadDepthRenew] "
                GetSQL_Insert_TMS_TyreType &= ", [TreadPattern] "
                GetSQL_Insert_TMS_TyreType &= ", [Cost] "
                GetSQL_Insert_TMS_TyreType &= ", [RecPressure] "
                GetSQL_Insert_TMS_TyreType &= ", [RecNumRetreads] "
                GetSQL_Insert_TMS_TyreType &= ", [RotationInterval] "
                GetSQL_Insert_TMS_TyreType &= ", [ProposedCaseKMs] "
                GetSQL_Insert_TMS_TyreType &= ", [ProposedNewKMs] "
                GetSQL_Insert_TMS_TyreType &= ", [ProposedRetreadKMs] "
                GetSQL_Insert_TMS_TyreType &= ", [Active] "
                GetSQL_Insert_TMS_TyreType &= ", [LastUpdated] "
                GetSQL_Insert_TMS_TyreType &= " ) "
                GetSQL_Insert_TMS_TyreType &= " VALUES "
                GetSQL_Insert_TMS_TyreType &= " ( "
                GetSQL_Insert_TMS_TyreType &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' A ManufacturerID of 3 is appended as ", 3" with no quoting; the same applies to
                ' each unquoted numeric field below.
                GetSQL_Insert_TMS_TyreType &= ", " & .ManufacturerID
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Str2SQL(.TyreSize)
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Str2SQL(.Width)
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Str2SQL(.RimSize)
                GetSQL_Insert_TMS_TyreType &= ", " & .Ply
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Str2SQL(.Specifications)
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Str2SQL(.MaxLoad)
                GetSQL_Insert_TMS_TyreType &= ", " & .TreadDepthNew
                GetSQL_Insert_TMS_TyreType &= ", " & .TreadDepthRenew
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Str2SQL(.TreadPattern)
                GetSQL_Insert_TMS_TyreType &= ", " & .Cost
                GetSQL_Insert_TMS_TyreType &= ", " & .RecPressure
                GetSQL_Insert_TMS_TyreType &= ", " & .RecNumRetreads
                GetSQL_Insert_TMS_TyreType &= ", " & .RotationInterval
                GetSQL_Insert_TMS_TyreType &= ", " & .ProposedCaseKMs
                GetSQL_Insert_TMS_TyreType &= ", " & .ProposedNewKMs
                GetSQL_Insert_TMS_TyreType &= ", " & .ProposedRetreadKMs
                GetSQL_Insert_TMS_TyreType &= ", " & .Active
                GetSQL_Insert_TMS_TyreType &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Insert_TMS_TyreType &= " ) "
            End With
        Catch ex As Exception
            ' On any exception the partial statement is replaced by a call to LogCriticalError
            ' naming this method. A caller that runs the returned string therefore executes that
            ' call instead of a half-built INSERT.
            GetSQL_Insert_TMS_TyreType = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Sets every column except ID from the object and limits the change to the row whose ID equals
    ''' .ID. Each assignment ends with ", " except LastUpdated, which must stay last so no trailing
    ''' comma reaches WHERE. For ID 42 the statement ends with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TyreType(ByVal typTMS_TyreType As cls_TMS_TyreType, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_TyreType = ""
        Try
            With typTMS_TyreType
                GetSQL_Update_TMS_TyreType = " UPDATE [TMS_TyreType] "
                GetSQL_Update_TMS_TyreType &= " SET "
                GetSQL_Update_TMS_TyreType &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                GetSQL_Update_TMS_TyreType &= " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
                GetSQL_Update_TMS_TyreType &= " [ManufacturerID] = " & .ManufacturerID & ", "
                GetSQL_Update_TMS_TyreType &= " [TyreSize] = " & typConnection.dbcConnector.Str2SQL(.TyreSize) & ", "
                GetSQL_Update_TMS_TyreType &= " [Width] = " & typConnection.dbcConnector.Str2SQL(.Width) & ", "
                GetSQL_Update_TMS_TyreType &= " [RimSize] = " & typConnection.dbcConnector.Str2SQL(.RimSize) & ", "
                GetSQL_Update_TMS_TyreType &= " [Ply] = " & .Ply & ", "
                GetSQL_Update_TMS_TyreType &= " [Specifications] = " & typConnection.dbcConnector.Str2SQL(.Specifications) & ", "
                GetSQL_Update_TMS_TyreType &= " [MaxLoad] = " & typConnection.dbcConnector.Str2SQL(.MaxLoad) & ", "
                GetSQL_Update_TMS_TyreType &= " [TreadDepthNew] = " & .TreadDepthNew & ", "
                GetSQL_Update_TMS_TyreType &= " [TreadDepthRenew] = " & .TreadDepthRenew & ", "
                GetSQL_Update_TMS_TyreType &= " [TreadPattern] = " & typConnection.dbcConnector.Str2SQL(.TreadPattern) & ", "
                GetSQL_Update_TMS_TyreType &= " [Cost] = " & .Cost & ", "
                GetSQL_Update_TMS_TyreType &= " [RecPressure] = " & .RecPressure & ", "
                GetSQL_Update_TMS_TyreType &= " [RecNumRetreads] = " & .RecNumRetreads & ", "
                GetSQL_Update_TMS_TyreType &= " [RotationInterval] = " & .RotationInterval & ", "
                GetSQL_Update_TMS_TyreType &= " [ProposedCaseKMs] = " & .ProposedCaseKMs & ", "
                GetSQL_Update_TMS_TyreType &= " [ProposedNewKMs] = " & .ProposedNewKMs & ", "
                GetSQL_Update_TMS_TyreType &= " [ProposedRetreadKMs] = " & .ProposedRetreadKMs & ", "
                GetSQL_Update_TMS_TyreType &= " [Active] = " & .Active & ", "
                GetSQL_Update_TMS_TyreType &= " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                GetSQL_Update_TMS_TyreType &= " WHERE "
                GetSQL_Update_TMS_TyreType &= " [ID] "
                GetSQL_Update_TMS_TyreType &= " = "
                GetSQL_Update_TMS_TyreType &= .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: the caller receives the LogCriticalError call
            ' instead of a partial UPDATE.
            GetSQL_Update_TMS_TyreType = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns a SELECT of every column that Populate_TMS_TyreType reads, with sCondition appended
    ''' verbatim after FROM. The caller must therefore supply the WHERE keyword and a leading space,
    ''' as in " WHERE [ID] = 5", and an empty condition selects every row. A column added to
    ''' Populate_TMS_TyreType must also be added here, or reading it by name fails.
    ''' </summary>
    Public Shared Function GetSQL_TMS_TyreType(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_TMS_TyreType = ""
        Try
            GetSQL_TMS_TyreType = " SELECT "
            GetSQL_TMS_TyreType &= "  [ID] "
            GetSQL_TMS_TyreType &= ", [Code] "
            GetSQL_TMS_TyreType &= ", [Description] "
            GetSQL_TMS_TyreType &= ", [ManufacturerID] "
            GetSQL_TMS_TyreType &= ", [TyreSize] "
            GetSQL_TMS_TyreType &= ", [Width] "
            GetSQL_TMS_TyreType &= ", [RimSize] "
            GetSQL_TMS_TyreType &= ", [Ply] "
            GetSQL_TMS_TyreType &= ", [Specifications] "
            GetSQL_TMS_TyreType &= ", [MaxLoad] "
            GetSQL_TMS_TyreType &= ", [TreadDepthNew] "
            GetSQL_TMS_TyreType &= ", [TreadDepthRenew] "
            GetSQL_TMS_TyreType &= ", [TreadPattern] "
            GetSQL_TMS_TyreType &= ", [Cost] "
            GetSQL_TMS_TyreType &= ", [RecPressure] "
            GetSQL_TMS_TyreType &= ", [RecNumRetreads] "
            GetSQL_TMS_TyreType &= ", [RotationInterval] "
            GetSQL_TMS_TyreType &= ", [ProposedCaseKMs] "
            GetSQL_TMS_TyreType &= ", [ProposedNewKMs] "
            GetSQL_TMS_TyreType &= ", [ProposedRetreadKMs] "
            GetSQL_TMS_TyreType &= ", [Active] "
            GetSQL_TMS_TyreType &= ", [LastUpdated] "
            GetSQL_TMS_TyreType &= " FROM [TMS_TyreType] "
            GetSQL_TMS_TyreType &= sCondition
        Catch ex As Exception
            GetSQL_TMS_TyreType = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Wraps the id in a search clause and delegates to the string overload, so id 7 becomes "
    ''' WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetTMS_TyreType(ByVal lTMS_TyreTypeID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_TyreType
        Dim typTMS_TyreType As New cls_TMS_TyreType
        Try
            typTMS_TyreType = GetTMS_TyreType(" WHERE [ID] = " & lTMS_TyreTypeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_TyreType
    End Function
    ''' <summary>
    ''' Runs the SELECT for sSearchClause and keeps only the first returned row, so a clause
    ''' matching several rows returns whichever comes first. When nothing matches, the blank object
    ''' still goes through PopulateManufacturer with its default ManufacturerID.
    ''' </summary>
    Public Shared Function GetTMS_TyreType(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_TyreType
        Dim typTMS_TyreType As New cls_TMS_TyreType
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_TyreType(sSearchClause, typConnection)
            typTMS_TyreType = Populate_TMS_TyreType(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
            PopulateManufacturer(typTMS_TyreType, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_TyreType
    End Function
    ''' <summary>
    ''' Reports whether another tyre type already uses sCode, excluding the row with ID lTyreTypeID
    ''' so a record being edited is not its own duplicate. For code "R22" and ID 12, it searches for
    ''' rows whose Code equals the Str2SQL form of "R22" and whose ID is not 12. Finding rows gives
    ''' True and finding none gives False.
    ''' </summary>
    Public Shared Function IsExistTMS_TyreType(ByVal sCode As String, ByVal lTyreTypeID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_TyreType(" WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lTyreTypeID, typConnection)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after a connector error or a caught exception, so any failure answers True and
        ' the code is treated as already taken.
        Return True
    End Function
#End Region
End Class
