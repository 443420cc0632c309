' Maps rows of the [FMS_GL_Mappinglines] table to cls_FMS_GLMappingDetail objects and back, using
' hand-built T-SQL strings. Reads go from GetFMS_GL_MappingDetail (by ID or by clause) through
' GetSQL_FMS_GL_MappingDetail and dbcConnector.GetDataSet into Populate_FMS_GL_MappingDetail.
' Writes go from Insert/Update through the matching GetSQL_* builder into dbcConnector.ExecSQL,
' while the delete builders only return SQL for the caller to run. Failures are reported through
' typConnection.chlHandler.Err_Handler with the current method name instead of being thrown.
' Callers therefore get a default object, False, Nothing or a LogCriticalError call rather than an
' exception. GetGLMappingDetail_Dataview returns a joined, sorted view of every line under one
' header.
Option Strict On

Imports DBConnector.DBCConstants

Public Class clsGLMappingDetail

    ''' <summary>
    ''' Populate the FMS_GL_MappingDetail class using the dataset that was created using a SQL that
    ''' obtained its data from the FMS_GL_MappingDetail table.
    ''' The first row of the data set is used to start populating the class
    ''' </summary>
    ''' <param name="dtsDataset">The data set that was created using a SQL that
    ''' obtained its data from the FMS_GL_MappingDetail table. (could contain 1 or more rows)</param>
    ''' <param name="typConnection">Type of connection to be used to populate</param>
    Public Shared Function Populate_FMS_GL_MappingDetail(dtsDataset As DataSet,
        typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FMS_GLMappingDetail

        ' Created before the Try so every path, including the error paths, returns a non-null
        ' object; fields not read from a row keep whatever the class initialises them to.
        Dim typFMS_GL_MappingDetail As New cls_FMS_GLMappingDetail
        Try
            With typConnection
                ' DatasetIsEmpty gives a three-way answer: Error reports the connector's stored
                ' exception, True (no rows) leaves the object at its defaults, and only False
                ' reads a row.
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case Is = DBConnector.TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case Is = DBConnector.TrueFalseErrorType.True
                        'Do Nothing

                    Case Is = DBConnector.TrueFalseErrorType.False
                        ' lRow is narrowed with CInt; an index past the last row throws, lands in
                        ' the Catch below and still returns the defaulted object.
                        With dtsDataset.Tables(0).Rows(CInt(lRow))
                            ' CLng on a DBNull value throws, so the four numeric columns must be
                            ' non-null for a full load, whereas the text columns below go through
                            ' ToString and turn DBNull into an empty string.
                            typFMS_GL_MappingDetail.ID = CLng(.Item("ID"))
                            typFMS_GL_MappingDetail.GL_MappingHeaderID = CLng(.Item("GL_MappingHeaderID"))
                            typFMS_GL_MappingDetail.GL_LocationID = CLng(.Item("GL_LocationID"))
                            typFMS_GL_MappingDetail.GL_AccountID = CLng(.Item("GL_AccountID"))
                            typFMS_GL_MappingDetail.Extrend_GL_Loc = .Item("Extrend_GL_Loc").ToString
                            typFMS_GL_MappingDetail.Extrend_GL_Acct = .Item("Extrend_GL_Acct").ToString
                            typFMS_GL_MappingDetail.GLMappingLinesNotes = .Item("GLMappingLinesNotes").ToString
                        End With
                End Select
            End With

        Catch ex As Exception
            ' The method name is taken by reflection so the handler can report where the failure
            ' happened.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_MappingDetail

    End Function

    Public Shared Function UpdateFMS_GL_MappingDetail(typFMS_GL_Mappinglines As cls_FMS_GLMappingDetail, typConnection As clsConnectionVars) As Boolean
        ' Assigning the function name sets the return value, so any failure before ExecSQL
        ' completes leaves the result False.
        UpdateFMS_GL_MappingDetail = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_FMS_GL_MappingDetail(typFMS_GL_Mappinglines, typConnection)

            ' ExecSQL's Boolean is passed straight back to the caller; on False the connector's
            ' own stored exception is reported, because no .NET exception was raised.
            UpdateFMS_GL_MappingDetail = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not UpdateFMS_GL_MappingDetail Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Insert a row in the FMS_GL_MappingDetail table using the data contained in the class.
    ''' </summary>
    ''' <param name="typFMS_GL_Mappinglines">FMS_GL_Mappinglines object containing the data to be saved
    ''' to the FMS_GL_MappingDetail table</param>
    ''' <param name="typConnection">Type of connection to be used to populate</param>
    ''' <remarks></remarks>
    Public Shared Function InsertFMS_GL_MappingDetail(typFMS_GL_Mappinglines As cls_FMS_GLMappingDetail, typConnection As clsConnectionVars) As Boolean
        ' Same pattern as UpdateFMS_GL_MappingDetail: False by default, ExecSQL's result returned,
        ' and the connector's error reported when it fails.
        InsertFMS_GL_MappingDetail = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FMS_GL_MappingDetail(typFMS_GL_Mappinglines, typConnection)

            InsertFMS_GL_MappingDetail = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not InsertFMS_GL_MappingDetail Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' ID is not written, so the new row's ID has to come from the database; numeric fields are
    ''' appended as bare values and the three text fields pass through dbcConnector.Str2SQL first.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_GL_MappingDetail(typFMS_GL_Mappinglines As cls_FMS_GLMappingDetail, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFMS_GL_Mappinglines
                sSQL = " INSERT INTO [FMS_GL_Mappinglines] "
                sSQL &= " ( "
                sSQL &= "  [GL_MappingHeaderID] "
                sSQL &= ", [GL_LocationID] "
                sSQL &= ", [GL_AccountID] "
                sSQL &= ", [Extrend_GL_Loc] "
                sSQL &= ", [Extrend_GL_Acct] "
                sSQL &= ", [GLMappingLinesNotes] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .GL_MappingHeaderID
                sSQL &= ", " & .GL_LocationID
                sSQL &= ", " & .GL_AccountID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Extrend_GL_Loc)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Extrend_GL_Acct)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GLMappingLinesNotes)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On any exception the returned text becomes a call to LogCriticalError naming this
            ' method, so a caller that executes it logs the failure instead of running a
            ' half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Update_FMS_GL_MappingDetail(typFMS_GL_Mappinglines As cls_FMS_GLMappingDetail,
            typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFMS_GL_Mappinglines
                ' Overwrites all six data columns of the row whose ID matches, so the object
                ' passed in must hold every current value, for instance one loaded by
                ' GetFMS_GL_MappingDetail.
                sSQL = " UPDATE [FMS_GL_Mappinglines] "
                sSQL &= " SET "
                sSQL &= "  [GL_MappingHeaderID] = " & .GL_MappingHeaderID
                sSQL &= ", [GL_LocationID] = " & .GL_LocationID
                sSQL &= ", [GL_AccountID] = " & .GL_AccountID
                sSQL &= ", [Extrend_GL_Loc] = " & typConnection.dbcConnector.Str2SQL(.Extrend_GL_Loc)
                sSQL &= ", [Extrend_GL_Acct] = " & typConnection.dbcConnector.Str2SQL(.Extrend_GL_Acct)
                sSQL &= ", [GLMappingLinesNotes] = " & typConnection.dbcConnector.Str2SQL(.GLMappingLinesNotes)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' For ID 42 the statement ends with "WHERE [ID] = 42".
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a delete for the single row with the object's ID; nothing here executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_GL_MappingDetail(typFMS_GL_Mappinglines As cls_FMS_GLMappingDetail, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_GL_Mappinglines] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_GL_Mappinglines.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' This overload removes every line of one header, e.g. header 7 gives "DELETE from
    ''' [FMS_GL_Mappinglines] WHERE [GL_MappingHeaderID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_GL_MappingDetail(lGLMappingHeaderID As Long, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE from [FMS_GL_Mappinglines] "
            sSQL &= " WHERE "
            sSQL &= " [GL_MappingHeaderID] = " & lGLMappingHeaderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The selected column names are the ones Populate_FMS_GL_MappingDetail reads, so a rename here
    ''' must be made there too.
    ''' </summary>
    Public Shared Function GetSQL_FMS_GL_MappingDetail(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [GL_MappingHeaderID] "
            sSQL &= ", [GL_LocationID] "
            sSQL &= ", [GL_AccountID] "
            sSQL &= ", [Extrend_GL_Loc] "
            sSQL &= ", [Extrend_GL_Acct] "
            sSQL &= ", [GLMappingLinesNotes] "
            sSQL &= " FROM [FMS_GL_Mappinglines] "

            ' sCondition is appended verbatim with no separator, so it must begin with a space and
            ' its own keyword, such as " WHERE [ID] = 5"; the default empty string selects every
            ' row.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Overload chosen by a Long argument; the ID is turned into a WHERE clause and handed to the
    ''' String overload.
    ''' </summary>
    Public Shared Function GetFMS_GL_MappingDetail(lFMS_GL_MappinglinesID As Long, typConnection As clsConnectionVars) As cls_FMS_GLMappingDetail

        Dim typFMS_GL_MappingDetail As New cls_FMS_GLMappingDetail

        Try
            ' For ID 5 this passes " WHERE [ID] = 5".
            typFMS_GL_MappingDetail = GetFMS_GL_MappingDetail(" WHERE [ID] = " & lFMS_GL_MappinglinesID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_MappingDetail

    End Function

    ''' <summary>
    ''' Returns a dataview representing the mapping detail records of the given mapping header.
    ''' GLMappingHeaderID is one of MappingHeader table
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetGLMappingDetail_Dataview(lGLMappingHeaderID As Long, typConnection As clsConnectionVars) As DataView

        ' Starts as an empty view, but the result of GetDataView replaces it, so the method can
        ' still return Nothing when the connector fails.
        Dim dvwValue As New DataView
        Try
            Dim sSQL As String = ""

            ' The caller sees these aliases (Export_GL_AcctNo, Export_GL_Location, GL_AcctNo,
            ' GL_AcctName, GL_Location), not the table's own column names.
            sSQL = " SELECT " & vbNewLine
            sSQL &= " FMS_GL_MAPPINGLINES.GL_LocationID as GL_LocationID" & vbNewLine
            sSQL &= " , FMS_GL_MAPPINGLINES.GL_AccountID as GL_AccountID" & vbNewLine
            sSQL &= " , FMS_GL_MAPPINGLINES.GLMappingLinesNotes as GLMappingLinesNotes" & vbNewLine
            sSQL &= " , FMS_GL_MAPPINGLINES.Extrend_GL_Acct as Export_GL_AcctNo" & vbNewLine
            sSQL &= " , FMS_GL_MAPPINGLINES.Extrend_GL_Loc as Export_GL_Location" & vbNewLine
            sSQL &= " , FMS_Account.ID" & vbNewLine
            sSQL &= " , FMS_GL_Account.GL_AccountNo AS GL_AcctNo  " & vbNewLine
            sSQL &= " , FMS_Account.AccountName AS GL_AcctName" & vbNewLine
            sSQL &= " , FMS_GL_Location.Code As GL_Location" & vbNewLine
            sSQL &= " FROM FMS_GL_MAPPINGLINES" & vbNewLine
            ' LEFT JOINs keep lines whose account or location has no match, with NULL in the
            ' joined columns; the header join adds no selected column.
            sSQL &= " LEFT JOIN [FMS_GL_MAPPINGHEADER] ON [FMS_GL_MAPPINGLINES].[GL_MappingHeaderID] = [FMS_GL_MAPPINGHEADER].[ID] " & vbNewLine
            sSQL &= " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [FMS_GL_MAPPINGLINES].[GL_AccountID]" & vbNewLine
            ' The account name is reached in two steps: the line's GL_AccountID points to
            ' FMS_GL_Account, whose AccountID points to FMS_Account.
            sSQL &= " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] " & vbNewLine
            sSQL &= " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = [FMS_GL_MAPPINGLINES].[GL_LocationID]" & vbNewLine
            sSQL &= " WHERE GL_MappingHeaderID = " & lGLMappingHeaderID
            ' Sorts by location ID, then by the GL_AcctNo alias, which SQL Server accepts in ORDER
            ' BY.
            sSQL &= " ORDER BY FMS_GL_MAPPINGLINES.GL_LocationID, GL_AcctNo"

            dvwValue = typConnection.dbcConnector.GetDataView(sSQL)


            ' Either a null view or a view without a table counts as failure and reports the
            ' connector's stored exception.
            If IsNothing(dvwValue) OrElse
                IsNothing(dvwValue.Table) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvwValue

    End Function

    ''' <summary>
    ''' Return an FMS_GL_MappingDetail object containing the values of the database row identified by the given search clause.
    ''' </summary>
    ''' <param name="sSearchClause">The search clause. The search clause should identify a single record</param>
    ''' <returns></returns>
    Public Shared Function GetFMS_GL_MappingDetail(sSearchClause As String, typConnection As clsConnectionVars) As cls_FMS_GLMappingDetail

        ' Default object returned when the lookup throws before Populate runs.
        GetFMS_GL_MappingDetail = New cls_FMS_GLMappingDetail

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_GL_MappingDetail(typConnection, sSearchClause)

            ' Always reads row 0, so a clause matching several rows yields the first one returned,
            ' and a clause matching none yields the default object.
            GetFMS_GL_MappingDetail = Populate_FMS_GL_MappingDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
