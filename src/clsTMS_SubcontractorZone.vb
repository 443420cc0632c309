' Maps rows of the TMS_SubcontractorZone table to cls_TMS_SubcontractorZone objects and builds the
' SQL text that reads, inserts, updates, deletes and activates them, running it through the
' connector held in clsConnectionVars. Reads pass a WHERE condition to
' GetSQL_TMS_SubcontractorZone, fetch a DataSet with GetDataSet and map it with
' Populate_TMS_SubcontractorZone. Writes build their text with the GetSQL_ builders and run it
' with ExecSQL, optionally replacing the zone's lines through clsTMS_SubcontractorZoneLine. Caught
' failures go to the handler's Err_Handler instead of propagating, so callers see a default-valued
' object, False, Nothing or an empty string. Further lookups find a subcontractor's active zone
' for a suburb and postcode or for an address, and check a zone's postcodes against that
' subcontractor's other active zones.
Imports CentralHandlerLibrary
Imports DBConnector
Imports AdvancedTextBox
''' <summary>
''' GetDetails is the only instance member, there to satisfy iGetDetails; every other member is
''' Shared and receives the connector and error handler through its clsConnectionVars argument.
''' </summary>
Public Class clsTMS_SubcontractorZone
    Implements iGetDetails
    '** Populate_ functions
    Public Shared Function Populate_TMS_SubcontractorZone(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_SubcontractorZone
        ' The object is created up front and returned on every path, so an empty dataset, a
        ' connector error or an exception gives the caller a default-valued object rather than
        ' Nothing; lRow picks the row of the first table to map and defaults to the first.
        Dim typTMS_SubcontractorZone As New cls_TMS_SubcontractorZone
        Try
            ' DatasetIsEmpty has three outcomes: Error when the query failed, True when no rows
            ' came back, False when at least one row exists; only False leads to mapping.
            Dim enErrorType As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enErrorType <> TrueFalseErrorType.Error Then
                If enErrorType = TrueFalseErrorType.False Then
                    ' An lRow past the last row throws inside this block; the Catch reports it and
                    ' the object is returned with whatever fields were already set.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_SubcontractorZone.ID = .Item("ID")
                        typTMS_SubcontractorZone.SubcontractorID = .Item("SubcontractorID")
                        ' Code, Description and TransitDays go through ToString, so a NULL column
                        ' becomes an empty string instead of a DBNull value.
                        typTMS_SubcontractorZone.Code = .Item("Code").ToString
                        typTMS_SubcontractorZone.Description = .Item("Description").ToString
                        typTMS_SubcontractorZone.TransitDays = .Item("TransitDays").ToString
                        typTMS_SubcontractorZone.Active = .Item("Active")
                        typTMS_SubcontractorZone.CreatedByID = .Item("CreatedByID")
                        ' The two dates are copied only when not NULL; a NULL date keeps the value
                        ' the new object started with.
                        If IsDBNull(.Item("DateCreated")) = False Then
                            typTMS_SubcontractorZone.DateCreated = .Item("DateCreated")
                        End If
                        typTMS_SubcontractorZone.UpdatedByID = .Item("UpdatedByID")
                        If IsDBNull(.Item("DateUpdated")) = False Then
                            typTMS_SubcontractorZone.DateUpdated = .Item("DateUpdated")
                        End If
                    End With
                End If
            Else
                ' On the Error outcome the connector's stored exception is reported, and the
                ' default object is still returned below.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorZone
    End Function
    ''' <summary>
    ''' Only the ID column of each row is read; every zone is then reloaded with its own query
    ''' through GetSubcontractorZone, so the input needs an ID column and nothing else, and zone
    ''' lines are not loaded. The function returns Nothing, not an empty list, when the dataset has
    ''' no rows, on a connector error or after an exception.
    ''' </summary>
    Public Shared Function Populate_TMS_SubcontractorZones(ByVal dstDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_SubcontractorZone)
        Try
            Dim typTMS_SubcontractorZones As List(Of cls_TMS_SubcontractorZone)
            Dim enErrorType As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            If enErrorType <> TrueFalseErrorType.Error Then
                If enErrorType = TrueFalseErrorType.False Then
                    typTMS_SubcontractorZones = New List(Of cls_TMS_SubcontractorZone)
                    Dim drwDataRow As DataRow
                    For Each drwDataRow In dstDataset.Tables(0).Rows
                        Dim typNewTMS_SubcontractorZone As New cls_TMS_SubcontractorZone

                        ' The object created on the line above is replaced by the reloaded zone; a
                        ' failed reload still adds a default-valued object, because
                        ' GetSubcontractorZone returns one on every failure path.
                        typNewTMS_SubcontractorZone = clsTMS_SubcontractorZone.GetSubcontractorZone(drwDataRow.Item("ID"), typConnection)
                        typTMS_SubcontractorZones.Add(typNewTMS_SubcontractorZone)
                    Next
                    Return typTMS_SubcontractorZones
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    '** Is_Exist and Is_Unique functions
    'the Is_Existfunction returns true if it finds a record like the one provided. If the record does not exist then the function returns False 
    Public Shared Function IsExistTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal bIgnoreThisID As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        ' A duplicate means another row with the same SubcontractorID and the same Code, whatever
        ' its Active value. With bIgnoreThisID set, the record's own ID is excluded so an edited
        ' zone does not match its saved self: for ID 7, SubcontractorID 3 and Code NTH the
        ' condition becomes WHERE [SubcontractorID] = 3 AND [Code] = <Str2SQL of NTH> AND ID <> 7.
        ' Passing False compares against every row.
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            'Values that must exist in other records in order to be found as duplicates
            sCondition = " WHERE [SubcontractorID] = " & typTMS_SubcontractorZone.SubcontractorID & " AND [Code] = " & typConnection.dbcConnector.Str2SQL(typTMS_SubcontractorZone.Code)
            'Add the ID condition if value for 'ignore this ID' was passed
            If bIgnoreThisID Then
                sCondition = sCondition & " AND ID <> " & typTMS_SubcontractorZone.ID
            End If
            'Form the SQL
            sSQL = GetSQL_TMS_SubcontractorZone(sCondition, typConnection)
            'Get the records that satisfy the criteria
            Dim Result As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A query error is reported and leaves bResult False, so the caller gets the same
            ' answer as for no duplicate; any returned row makes it True.
            Dim enErrorType As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(Result)
            Select Case enErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    bResult = True
                Case TrueFalseErrorType.True
                    'NO records returned so the record is not existing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    '** InsertUpdate functions
    Public Shared Function UpdateTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal typConnection As clsConnectionVars) As Boolean
        ' Saves only the zone row; its Lines are left as they are in the database. A False from
        ' ExecSQL is reported here with the connector's stored exception.
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' With bAndSaveLines the stored lines are replaced, not merged: every line row for this zone
    ''' ID is deleted, then each object in Lines is inserted. Each step is its own ExecSQL call, the
    ''' loop stops at the first failed insert, and this method does not undo steps already run, so a
    ''' failure partway leaves only the lines inserted before it.
    ''' </summary>
    Public Shared Function UpdateTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal bAndSaveLines As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult And bAndSaveLines Then
                ' The condition goes in without a leading WHERE keyword, unlike the conditions
                ' this class passes to its own SELECT builder.
                sSQL = clsTMS_SubcontractorZoneLine.GetSQL_Delete_TMS_SubcontractorZoneLine(" [SubcontractorZoneID] = " & typTMS_SubcontractorZone.ID, typConnection)
                bResult = typConnection.dbcConnector.ExecSQL(sSQL)
                'save all the lines that are in the object
                If bResult Then
                    For Each Line In typTMS_SubcontractorZone.Lines
                        ' Each line is stamped with this zone's ID before insert, so lines built
                        ' without a parent or taken from another zone are attached to this one.
                        Line.SubcontractorZoneID = typTMS_SubcontractorZone.ID
                        bResult = clsTMS_SubcontractorZoneLine.InsertTMS_SubcontractorZoneLine(Line, typConnection)
                        If bResult = False Then Exit For
                    Next
                End If
            End If
            ' One report covers whichever step failed, using the connector's stored exception.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' This overload does not read the new identity back, so the object's ID is unchanged after the
    ''' insert; the overload with bAndSaveLines sets it even when that flag is False.
    ''' </summary>
    Public Shared Function InsertTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            'local variables
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    Public Shared Function InsertTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal bAndSaveLines As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            ' The identity is read right after the zone insert and before any line insert, because
            ' the line inserts also go through the connector and each line needs the parent's ID
            ' in SubcontractorZoneID. It is read even when the insert failed, so ID then holds
            ' whatever Identity reports.
            typTMS_SubcontractorZone.ID = typConnection.dbcConnector.Identity
            If bResult And bAndSaveLines Then
                'save all the lines that are in the object
                If bResult Then
                    For Each Line In typTMS_SubcontractorZone.Lines
                        Line.SubcontractorZoneID = typTMS_SubcontractorZone.ID
                        bResult = clsTMS_SubcontractorZoneLine.InsertTMS_SubcontractorZoneLine(Line, typConnection)
                        If bResult = False Then Exit For
                    Next
                End If
            End If
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Returns an empty string, after reporting, when Code or Description is empty. ID is left to
    ''' the database; CreatedByID is the current user from the handler and DateCreated is the
    ''' server's GETDATE(), while UpdatedByID and DateUpdated come from the object. TransitDays is
    ''' written through Str2SQL as text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_SubcontractorZone
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [TMS_SubcontractorZone] "
                sSQL &= " ( "
                sSQL &= "  [SubcontractorID] "
                sSQL &= ", [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Active] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= ", [DateUpdated] "
                sSQL &= ", [TransitDays] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .SubcontractorID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .Active
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", GETDATE() "
                sSQL &= ", " & .UpdatedByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TransitDays)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' The method name is embedded in the fallback text, e.g. EXEC LogCriticalError
            ' 'GetSQL_Insert_TMS_SubcontractorZone', so the caller's ExecSQL runs that call in
            ' place of the insert.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'do nothing as the generated SQL will throw an error if saved to the database
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Every column is rewritten from the object, including CreatedByID and DateCreated, so the
    ''' object must come from a load such as Populate_TMS_SubcontractorZone; a hand-built object
    ''' would overwrite those columns with its defaults. Unlike the insert, UpdatedByID and
    ''' DateUpdated come from the object, not from the current user or the server clock. Empty Code
    ''' or Description returns an empty string after reporting.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_SubcontractorZone
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                'set the sql
                sSQL = " UPDATE [TMS_SubcontractorZone] "
                sSQL &= " SET "
                sSQL &= "  [SubcontractorID] = " & .SubcontractorID
                sSQL &= ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [TransitDays] = " & typConnection.dbcConnector.Str2SQL(.TransitDays)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [CreatedByID] = " & .CreatedByID
                sSQL &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL &= ", [UpdatedByID] = " & .UpdatedByID
                sSQL &= ", [DateUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The WHERE matches only the row whose ID equals the object's ID; an ID with no
                ' row updates nothing.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'do nothing as the generated SQL will throw an error if saved to the database
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    '** Delete functions
    Public Shared Function GetSQL_Delete_TMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone, ByVal typConnection As clsConnectionVars) As String
        ' The statement covers the zone row alone; its line rows in TMS_SubcontractorZoneLine are
        ' not part of it.
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_SubcontractorZone] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_SubcontractorZone.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'do nothing as the generated SQL will throw an error if saved to the database
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    '** SQL functions
    Public Shared Function GetSQL_TMS_SubcontractorZone(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        ' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
        ' WHERE, as every caller here does, or be empty to select all rows. The column list covers
        ' every name Populate_TMS_SubcontractorZone reads.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [SubcontractorID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [Active] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [UpdatedByID] "
            sSQL &= ", [DateUpdated] "
            sSQL &= ", [TransitDays] "
            sSQL &= " FROM [TMS_SubcontractorZone] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'do nothing as the generated SQL will throw an error if saved to the database
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Chosen over the String overload by its Long argument; it wraps the ID in a WHERE clause and
    ''' hands it to that overload.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorZone(ByVal lTMS_SubcontractorZoneID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
        Dim typTMS_SubcontractorZone As New cls_TMS_SubcontractorZone
        Try
            typTMS_SubcontractorZone = GetTMS_SubcontractorZone(" WHERE [ID] = " & lTMS_SubcontractorZoneID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorZone
    End Function

    ''' <summary>
    ''' Unlike GetSubcontractorZone(String), this checks DatasetIsEmpty itself and calls Populate
    ''' only when rows exist. When several rows match, only the first is mapped, because Populate's
    ''' lRow defaults to 0; no match returns a default-valued object with no report.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorZone(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
        Dim typTMS_SubcontractorZone As New cls_TMS_SubcontractorZone
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_SubcontractorZone(sSearchClause, typConnection)
            Dim dstTMS_SubcontractorZone As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim enErrorType As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstTMS_SubcontractorZone)
            Select Case enErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return typTMS_SubcontractorZone
                Case TrueFalseErrorType.False
                    typTMS_SubcontractorZone = Populate_TMS_SubcontractorZone(dstTMS_SubcontractorZone, typConnection)
                Case TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorZone
    End Function

    ''' <summary>
    ''' lID, sCode and sDescription are inputs and outputs: the one named by eSearch is the search
    ''' key, and on success all three are overwritten from the found row. Returns True only for
    ''' exactly one match. A search by ID ignores the Active flag, while searches by Code or
    ''' Description look only at active zones. Database access goes through the handler's
    ''' DatabaseObject, not a clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dstTMS_SubcontractorZone As New DataSet
            If eSearch <> eSearchField.ID Then
                ' For Code or Description searches the query is wrapped in a derived table with
                ' TOP 2, since two rows are enough to tell one match from several. Searching Code
                ' for NTH builds SELECT TOP 2 * FROM ( SELECT [ID], [Code], [Description],
                ' [TransitDays] FROM [TMS_SubcontractorZone] WHERE TMS_SubcontractorZone.Active =
                ' 1 ) As [SubcontractorZone] WHERE [Code] = <Str2SQL of NTH>.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [ID] "
            sSQL &= "  ,[Code] "
            sSQL &= "  ,[Description] "
            sSQL &= "  ,[TransitDays] "
            sSQL &= " FROM "
            sSQL &= "   [TMS_SubcontractorZone] "
            If eSearch = eSearchField.ID Then
                sSQL = sSQL & " WHERE [TMS_SubcontractorZone].[ID] = " & lID
            Else
                sSQL = sSQL & " WHERE TMS_SubcontractorZone.Active = " & 1
                sSQL &= " ) As [SubcontractorZone] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = sSQL & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL = sSQL & " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            dstTMS_SubcontractorZone = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Dim eOutcome As TrueFalseErrorType = chlHandler.DatabaseObject.DatasetIsEmpty(dstTMS_SubcontractorZone)
            If eOutcome = TrueFalseErrorType.Error Then
                chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            ElseIf eOutcome = TrueFalseErrorType.True Then
                'Record not found
                Return False
            ElseIf eOutcome = TrueFalseErrorType.False Then
                'Record(s) found
                If dstTMS_SubcontractorZone.Tables(0).Rows.Count > 1 Then
                    'There is more than one record that match these information
                    Return False
                Else
                    ' Only Code, Description and ID are written back to the ByRef arguments;
                    ' TransitDays is selected but not returned.
                    sCode = dstTMS_SubcontractorZone.Tables(0).Rows(0).Item("Code")
                    sDescription = dstTMS_SubcontractorZone.Tables(0).Rows(0).Item("Description")
                    lID = dstTMS_SubcontractorZone.Tables(0).Rows(0).Item("ID")
                    Return True
                End If
            End If
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads by ID through the condition overload and, when bPopulatePostCodeLines is set, replaces
    ''' the result with what clsTMS_SubcontractorZoneLine.Populate_TMS_SubcontractorZoneLines
    ''' returns for it. That line-loading call sits outside the Try, so an exception from it reaches
    ''' the caller instead of Err_Handler.
    ''' </summary>
    Public Shared Function GetSubcontractorZone(ByVal lSubcontractorZoneID As Long, ByVal typConnection As clsConnectionVars, Optional bPopulatePostCodeLines As Boolean = False) As cls_TMS_SubcontractorZone
        Dim typTMS_SubcontractorZone As New cls_TMS_SubcontractorZone

        Try
            typTMS_SubcontractorZone = GetSubcontractorZone(" WHERE [ID] = " & lSubcontractorZoneID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        If bPopulatePostCodeLines Then
            typTMS_SubcontractorZone = clsTMS_SubcontractorZoneLine.Populate_TMS_SubcontractorZoneLines(typTMS_SubcontractorZone, typConnection, 0)
        End If
        Return typTMS_SubcontractorZone
    End Function

    ''' <summary>
    ''' The DataSet goes straight to Populate_TMS_SubcontractorZone, which does the empty and error
    ''' checks and maps the first matching row.
    ''' </summary>
    Public Shared Function GetSubcontractorZone(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
        Dim typTMS_SubcontractorZone As New cls_TMS_SubcontractorZone

        Try
            Dim sSQL As String = GetSQL_TMS_SubcontractorZone(sCondition, typConnection)
            typTMS_SubcontractorZone = clsTMS_SubcontractorZone.Populate_TMS_SubcontractorZone(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorZone
    End Function

    ''' <summary>
    ''' Finds the subcontractor's active zone whose lines point at a Postcode row with this exact
    ''' suburb and postcode. A default-valued object is returned without a query when
    ''' lSubcontractorID is 0 or sPostcode is empty; sSuburb is not checked. The inner query yields
    ''' only zone IDs and the outer GetTMS_SubcontractorZone call reloads the full columns, mapping
    ''' the first zone if several match.
    ''' </summary>
    Public Shared Function GetSubcontractorZone(ByVal lSubcontractorID As Long, ByVal sSuburb As String, ByVal sPostcode As String, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
        Dim typTMS_SubcontractorZone As New cls_TMS_SubcontractorZone
        Try
            Dim sSQL As String = ""
            If lSubcontractorID = 0 Or sPostcode = "" Then
                Return typTMS_SubcontractorZone
            End If
            sSQL = " SELECT " & vbCrLf
            sSQL = sSQL & " SZ.ID " & vbCrLf
            sSQL = sSQL & " FROM [TMS_SubcontractorZone] SZ " & vbCrLf
            sSQL = sSQL & " LEFT JOIN [TMS_SubcontractorZoneLine] SZL ON SZL.SubcontractorZoneID = SZ.ID " & vbCrLf
            sSQL = sSQL & " LEFT JOIN [Postcode] PC ON PC.ID = SZL.PostCodeID  " & vbCrLf
            sSQL = sSQL & " WHERE " & vbCrLf
            sSQL = sSQL & " SZ.Active = 1 " & vbCrLf
            sSQL = sSQL & " AND SubcontractorID = " & lSubcontractorID.ToString & vbCrLf
            ' Because Suburb and Postcode are compared with = in the WHERE, zones without lines,
            ' whose joined columns are NULL, drop out, so the LEFT JOINs act as inner joins here.
            sSQL = sSQL & " AND Suburb = " & typConnection.dbcConnector.Str2SQL(sSuburb) & vbCrLf
            sSQL = sSQL & " AND Postcode = " & typConnection.dbcConnector.Str2SQL(sPostcode) & vbCrLf

            typTMS_SubcontractorZone = clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(" WHERE ID IN (" & sSQL & ") ", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorZone
    End Function

    ''' <summary>
    ''' Same lookup as the suburb overload, but the suburb and postcode come from an Address row: a
    ''' zone matches when one of its lines points at a Postcode row whose Postcode and Suburb both
    ''' equal those of address lAddressID. A 0 subcontractor or address ID returns a default-valued
    ''' object without a query.
    ''' </summary>
    Public Shared Function GetSubcontractorZone(ByVal lSubcontractorID As Long, ByVal lAddressID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
        Dim typTMS_SubcontractorZone As New cls_TMS_SubcontractorZone
        Try
            Dim sSQL As String = ""
            If lSubcontractorID = 0 Or lAddressID = 0 Then
                Return typTMS_SubcontractorZone
            End If
            sSQL = " SELECT " & vbCrLf
            sSQL = sSQL & " SZ.ID " & vbCrLf
            sSQL = sSQL & " FROM [TMS_SubcontractorZone] SZ " & vbCrLf
            sSQL = sSQL & " LEFT JOIN [TMS_SubcontractorZoneLine] SZL ON SZL.SubcontractorZoneID = SZ.ID " & vbCrLf
            sSQL = sSQL & " LEFT JOIN [Postcode] PC ON PC.ID = SZL.PostCodeID  " & vbCrLf
            sSQL = sSQL & " LEFT JOIN [Address] A ON A.Postcode = PC.Postcode AND A.Suburb = PC.Suburb " & vbCrLf
            sSQL = sSQL & " WHERE " & vbCrLf
            sSQL = sSQL & " SZ.Active = 1 " & vbCrLf
            sSQL = sSQL & " AND SubcontractorID = " & lSubcontractorID.ToString & vbCrLf
            sSQL = sSQL & " AND A.ID = " & lAddressID.ToString & vbCrLf

            typTMS_SubcontractorZone = clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(" WHERE ID IN (" & sSQL & ") ", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorZone
    End Function

    ''' <summary>
    ''' Returns False without a query for an ID of 0 or less. The condition Active &lt;&gt; nActive
    ''' leaves the row, DateUpdated and UpdatedByID included, untouched when the flag already has
    ''' the requested value: deactivating zone 5 sends UPDATE TMS_SubcontractorZone SET Active = 0,
    ''' DateUpdated = GETDATE(), UpdatedByID = &lt;user&gt; WHERE ID = 5 AND Active &lt;&gt; 0.
    ''' </summary>
    Public Shared Function SetActive(ByVal lSubcontractorZoneID As Long, ByVal toActive As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = True
        Try
            Dim nActive As Integer = 1
            If toActive = False Then nActive = 0
            Dim sSQL As String = ""
            If lSubcontractorZoneID <= 0 Then Return False
            sSQL = "UPDATE TMS_SubcontractorZone SET Active = " & nActive
            sSQL = sSQL & ", DateUpdated = GETDATE() "
            sSQL = sSQL & ", UpdatedByID = " & typConnection.chlHandler.UserID
            sSQL = sSQL & " WHERE ID = " & lSubcontractorZoneID
            sSQL = sSQL & " AND Active <> " & nActive
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Checks whether any postcode on this zone's lines is already on a line of another active zone
    ''' of the same subcontractor. It returns an empty string when the zone has no lines, when
    ''' nothing clashes and after a reported error; otherwise a message naming the first clash. The
    ''' zone's own ID is excluded when above 0, so an edited zone does not clash with its saved
    ''' lines, while an ID of 0 is checked against every active zone of that subcontractor.
    ''' </summary>
    Public Shared Function CheckPostCodesNotExistInZones(ByVal typSubZone As cls_TMS_SubcontractorZone, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try
            Dim sSQL As String = ""
            Dim sPostCodes As String = ""
            If typSubZone.Lines Is Nothing OrElse typSubZone.Lines.Count = 0 Then Return ""
            ' The lines' PostCodeIDs are joined into a comma list for the IN clause: lines with
            ' PostCodeIDs 4 and 9 give IN (4,9).
            sPostCodes = String.Join(",", typSubZone.Lines.Select(Function(x) x.PostCodeID.ToString()).ToArray())
            sSQL = " SELECT "
            sSQL &= " SZ.ID "
            sSQL &= " ,SZ.[SubcontractorID] "
            sSQL &= " ,SZ.[Code] "
            sSQL &= " ,SZ.[Description] "
            sSQL &= " ,SZ.[Active] "
            sSQL &= " ,SZ.[CreatedByID] "
            sSQL &= " ,SZ.[DateCreated] "
            sSQL &= " ,SZ.[UpdatedByID] "
            sSQL &= " ,SZ.[DateUpdated] "
            sSQL &= " ,PC.Suburb "
            sSQL &= " ,PC.Postcode "
            sSQL &= " FROM [TMS_SubcontractorZone] SZ "
            sSQL &= " LEFT JOIN TMS_SubcontractorZoneLine SZL ON SZL.SubcontractorZoneID = SZ.ID  "
            sSQL &= " LEFT JOIN Postcode PC ON PC.ID = SZL.PostCodeID  "
            sSQL &= " WHERE "
            sSQL &= " [SubcontractorID] = " & typSubZone.SubcontractorID
            sSQL &= " AND SZL.PostCodeID IN (" & sPostCodes & ")"
            sSQL &= " AND SZ.Active = 1 "
            If typSubZone.ID > 0 Then
                sSQL &= " AND SZ.ID <> " & typSubZone.ID
            End If
            Dim dstResult As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim enErrorType As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstResult)
            Select Case enErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True ' no records
                    Return ""
                Case TrueFalseErrorType.False
                    ' Only the first returned row is described, as Duplicate found <Suburb>
                    ' <Postcode> in Zone <Code> <Description>, even when several postcodes clash.
                    sResult = "Duplicate found " & dstResult.Tables(0).Rows(0).Item("Suburb") & " " & dstResult.Tables(0).Rows(0).Item("Postcode") & " in Zone " & dstResult.Tables(0).Rows(0).Item("Code") & " " & dstResult.Tables(0).Rows(0).Item("Description")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

End Class
