' Reads and writes rows of the DocumentMaster table through the DBConnector held in
' clsConnectionVars, building each SQL statement as text. The insert and update builders return an
' empty string when DocumentPath or DocumentName is empty. Every builder returns an EXEC
' LogCriticalError call when building throws, and the insert and update methods test their SQL for
' that prefix. A read by ID goes GetDocumentMaster(ID) → GetDocumentMaster(search clause) →
' GetSQL_DocumentMaster → GetDataSet → Populate_DocumentMaster, which maps the first row onto a
' cls_DocumentMaster. These methods report failures through chlHandler.Err_Handler and do not
' rethrow them, so callers see default values, False or Nothing.
Imports CentralHandlerLibrary
Imports System.Reflection
Imports ICS_Security
Imports DBConnector


Public Class clsDocumentMaster


#Region "Public Methods"
    ''' <summary>
    ''' Maps row lRow of the first table onto a new cls_DocumentMaster, and the result is never
    ''' Nothing. An empty dataset leaves every default: 0, empty strings and an unset date. lRow
    ''' must index an existing row and fit in an Integer, because CInt converts it before indexing.
    ''' </summary>
    Friend Shared Function Populate_DocumentMaster(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DocumentMaster
        Dim typDocumentMaster As New cls_DocumentMaster
        Try
            ' DatasetIsEmpty answers True, False or Error, and the Error case reports the
            ' connector's own exception instead of treating the set as empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    '-- Nothing to do. Leave default values
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Numeric columns are assigned without a null check, so a null in one of
                        ' them raises an exception. The Catch reports it, and the object comes
                        ' back with only the fields set before that point.
                        typDocumentMaster.ID = .Item("ID")
                        typDocumentMaster.CRMNoteID = .Item("CRMNoteID")
                        typDocumentMaster.CreateByID = .Item("CreateByID")
                        ' CreateDate is the only column tested for DBNull, and a null date leaves
                        ' the field at the default Date value.
                        If Not IsDBNull(.Item("CreateDate")) Then typDocumentMaster.CreateDate = .Item("CreateDate")
                        typDocumentMaster.GroupID = .Item("GroupID")
                        ' ToString turns a DBNull path or name into an empty string, which the
                        ' insert and update builders then reject as a missing mandatory field.
                        typDocumentMaster.DocumentPath = .Item("DocumentPath").ToString
                        typDocumentMaster.DocumentName = .Item("DocumentName").ToString
                        typDocumentMaster.ReferenceID = .Item("ReferenceID")
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDocumentMaster
    End Function

    ''' <summary>
    ''' Returns the connector's ExecSQL result for the UPDATE text, or False when the builder handed
    ''' back its logging call.
    ''' </summary>
    Public Shared Function UpdateDocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            'Get SQL for Updating DocumentMaster.
            Dim sSQL As String = ""
            ' The returned text goes straight to ExecSQL before the prefix test below, so a
            ' builder exception also runs its EXEC LogCriticalError call on the database.
            sSQL = GetSQL_Update_DocumentMaster(typDocumentMaster, typConnection)

            'Execute.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            '-- The builder returns a logging call when it fails, so no row was updated.
            If sSQL.StartsWith("EXEC LogCriticalError ", StringComparison.Ordinal) Then Return False

            'Check for a DB Error.
            If bResult = False Then
                '-- Set Error Message.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateDocumentMaster, except that on success the new identity is
    ''' written back into the passed object.
    ''' </summary>
    Public Shared Function InsertDocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            'Get SQL for Inserting DocumentMaster.
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DocumentMaster(typDocumentMaster, typConnection)

            'Execute.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            '-- The builder returns a logging call when it fails, so no row was inserted.
            If sSQL.StartsWith("EXEC LogCriticalError ", StringComparison.Ordinal) Then Return False

            'Check for a DB Error.
            If bResult = False Then
                '-- Set Error Message.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' Identity() is read only after a successful ExecSQL. Because cls_DocumentMaster
                ' is a class, the caller's own object now carries the new key, so an ID of 0
                ' before the call becomes the generated value.
                typDocumentMaster.ID = typConnection.dbcConnector.Identity()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' This function returns the SQL needed to insert a typDocumentMaster object to the database. 
    ''' </summary>
    ''' <param name="typDocumentMaster">cls_DocumentMaster structure</param>
    ''' <returns>Insert SQL statement</returns>
    Friend Shared Function GetSQL_Insert_DocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDocumentMaster
                'Check for mandatory fields.
                If .DocumentPath = "" Then
                    ' DocumentPath is checked first, so when both fields are empty only the path
                    ' error is reported, and the empty sSQL is returned instead of SQL.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                ElseIf .DocumentName = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [DocumentMaster] "
                '-- Don't add Identity fields
                sSQL &= " ( "
                ' CreateDate is not in the column list, so any value set in
                ' typDocumentMaster.CreateDate is not stored on insert.
                sSQL &= "  [CRMNoteID] "
                sSQL &= ", [CreateByID] "
                sSQL &= ", [GroupID] "
                sSQL &= ", [DocumentPath] "
                sSQL &= ", [DocumentName] "
                sSQL &= ", [ReferenceID] "
                sSQL &= " ) "

                sSQL &= " VALUES "

                sSQL &= " ( "
                ' Numeric fields are concatenated as plain numbers, and only the two strings pass
                ' through Str2SQL. For CRMNoteID 5, CreateByID 2, GroupID 1 and ReferenceID 0 the
                ' list reads ( 5, 2, 1, path, name, 0 ), with path and name in Str2SQL's form.
                sSQL &= "  " & .CRMNoteID
                sSQL &= ", " & .CreateByID
                sSQL &= ", " & .GroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocumentName)
                sSQL &= ", " & .ReferenceID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' The logging call replaces any partly built SQL, and its fixed prefix is what
            ' InsertDocumentMaster tests for before returning False.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This function returns the SQL needed to update a typDocumentMaster to the database. 
    ''' </summary>
    ''' <param name="typDocumentMaster">cls_DocumentMaster structure</param>
    ''' <returns>Update SQL statement</returns>
    Friend Shared Function GetSQL_Update_DocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDocumentMaster
                'Check for mandatory fields.
                If .DocumentPath = "" Then
                    ' Follows the same mandatory-field rule as the insert builder: the path is
                    ' checked before the name, and an empty string is returned.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                ElseIf .DocumentName = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Every column except ID and CreateDate is overwritten with the object's current
                ' values, so any field never loaded into the object is written as its default.
                sSQL = " UPDATE [DocumentMaster] "
                sSQL &= " SET "
                sSQL &= "  [CRMNoteID] = " & .CRMNoteID
                sSQL &= ", [CreateByID] = " & .CreateByID
                sSQL &= ", [GroupID] = " & .GroupID
                sSQL &= ", [DocumentPath] = " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
                sSQL &= ", [DocumentName] = " & typConnection.dbcConnector.Str2SQL(.DocumentName)
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                ' The row is chosen by .ID alone, so for ID 12 the statement ends with WHERE [ID]
                ' = 12.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' UpdateDocumentMaster recognises this logging call by its prefix and returns False.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This function returns the SQL needed to delete a the cls_DocumentMaster present in the database.
    ''' </summary>
    ''' <param name="typDocumentMaster">cls_DocumentMaster structure</param>
    ''' <returns>Delete SQL statement</returns>
    Friend Shared Function GetSQL_Delete_DocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' No fields are validated and only ID is used, so the statement for ID 7 is DELETE
            ' [DocumentMaster] WHERE [ID] = 7.
            sSQL = " DELETE [DocumentMaster] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDocumentMaster.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This function returns the select SQL for DocumentMaster based on the condition passed.
    ''' </summary>
    ''' <param name="sCondition">Search condition</param>
    ''' <returns>Select SQL statement</returns>
    Public Shared Function GetSQL_DocumentMaster(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Selects the eight columns that Populate_DocumentMaster reads by name, so adding a
            ' mapped field needs a change in both places.
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [CRMNoteID] "
            sSQL &= ", [CreateByID] "
            sSQL &= ", [CreateDate] "
            sSQL &= ", [GroupID] "
            sSQL &= ", [DocumentPath] "
            sSQL &= ", [DocumentName] "
            sSQL &= ", [ReferenceID] "
            sSQL &= " FROM [DocumentMaster] "
            ' sCondition is appended verbatim and must carry its own leading space and WHERE
            ' keyword, as in " WHERE [ID] = 12". An empty condition selects every row.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This function returns the select SQL for GetSQL_DocumentMaster_CRMNoteID based on the condition passed.
    ''' </summary>
    ''' <param name="sCondition">Search condition</param>
    ''' <returns>Select SQL statement</returns>
    Public Shared Function GetSQL_DocumentMaster_CRMNoteID(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Returns a list shape rather than the DocumentMaster shape: ID, creator ID, document
            ' name, the creator's Username and the creation date as text.
            sSQL = " SELECT "
            sSQL = sSQL & " D.ID "
            sSQL = sSQL & ",D.CreateByID as [CreateByID]"
            sSQL = sSQL & ",D.documentname as [DocumentName] "
            sSQL = sSQL & ",U.Username As [Username]"
            ' Style 103 renders the date as dd/mm/yyyy in a char(10), so DateCreate holds text,
            ' not a date value.
            sSQL = sSQL & ",convert(char(10),D.CreateDate,103) As [DateCreate] "
            sSQL = sSQL & " FROM [DocumentMaster] D"
            ' The INNER JOIN drops any document whose CreateByID has no matching row in [User].
            sSQL = sSQL & " INNER JOIN [User] U ON D.CreateByID = U.ID"
            ' No space is added before sCondition, so the condition must begin with one, as the "
            ' WHERE [CRMNoteID] = ..." built by GetDocumentMaster_CRMID does.
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This function returns a populated cls_DocumentMaster structure.
    ''' </summary>
    ''' <param name="lDocumentMasterID">DocumentMaster ID</param>
    ''' <param name="typConnection">Database Structure Connection</param>
    ''' <returns>cls_DocumentMaster</returns>
    Public Shared Function GetDocumentMaster(ByVal lDocumentMasterID As Long, ByVal typConnection As clsConnectionVars) As cls_DocumentMaster
        Dim typDocumentMaster As New cls_DocumentMaster
        Try
            ' For ID 12 this builds " WHERE [ID] = 12", and because the argument is a String the
            ' call goes to the search-clause overload, which runs the query.
            typDocumentMaster = GetDocumentMaster(" WHERE [ID] = " & lDocumentMasterID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDocumentMaster
    End Function

    ''' <summary>
    ''' This function returns a populated cls_DocumentMaster structure using Document CRMNoteID.
    ''' </summary>
    ''' <param name="lDocumentMaster_CRMID">DocumentMasterCRM ID</param>
    ''' <returns>cls_DocumentMaster dataset</returns>
    Public Shared Function GetDocumentMaster_CRMID(ByVal lDocumentMaster_CRMID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        ' Returns the dataset even when it has no rows. Nothing comes back only when the connector
        ' reports an error or an exception is caught.
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DocumentMaster_CRMNoteID(" WHERE [CRMNoteID] = " & lDocumentMaster_CRMID, typConnection)
            Dim dstTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim vResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstTemp)
            If vResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            gcmlFunction.SetDefault(dstTemp, "")

            Return dstTemp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' This function returns a populated cls_DocumentMaster structure.
    ''' </summary>
    ''' <param name="sSearchClause">Condition to search values from DocumentMaster table.</param>
    ''' <returns>cls_DocumentMaster structure</returns>
    Friend Shared Function GetDocumentMaster(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DocumentMaster
        ' Only row 0 is mapped, so when the clause matches several rows the first one returned is
        ' used, and no match yields a default object.
        Dim typDocumentMaster As New cls_DocumentMaster
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DocumentMaster(sSearchClause, typConnection)
            typDocumentMaster = Populate_DocumentMaster(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDocumentMaster
    End Function
#End Region

End Class
