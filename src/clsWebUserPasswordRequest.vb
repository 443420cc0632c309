Imports DBConnector.DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Shared data-access routines for the WebUserPasswordRequest table. Each write runs in its own
''' transaction on the connector held in typConnection. Failures are reported through its handler
''' rather than thrown, so callers must check the return values.
''' </summary>
Public Class clsWebUserPasswordRequest
    ''' <summary>
    ''' Returns a list of webuserpasswordrequest objects filled from the records in the database, based on
    ''' the provided dataset.
    ''' </summary>
    ''' <param name="dtsDataset">Populated dataset containing records to be used in populating the new 
    ''' objects. Note that the dataset must contain all required fields, even if their data is not to
    ''' be retained in the instantiated objects.</param>
    ''' <param name="typConnection">Structure containing common database and program details</param>
    ''' <returns>List of populated objects, or a list containing no objects in case of error.</returns>
    ''' <remarks>Requires that the dataset contains all required fields.</remarks>
    Public Shared Function Populate_WebUserPasswordRequestList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_WebUserPasswordRequest)
        ' Created before the Try so the caller always gets a list back, never Nothing, even after
        ' an error.
        Dim lstWebUserPasswordRequests As New List(Of cls_WebUserPasswordRequest)
        Try
            ' DatasetIsEmpty answers False_ when there are rows. Case Else, the empty case,
            ' returns the empty list without reporting anything.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first table is read. ID, WebUserID and RequestID must be non-null.
                    ' A DBNull there throws, and rows added before that row stay in the returned
                    ' list.
                    For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim newWebUserPasswordRequest As New cls_WebUserPasswordRequest
                        newWebUserPasswordRequest.ID = dtrDataRow("ID")
                        newWebUserPasswordRequest.WebUserID = dtrDataRow("WebUserID")
                        newWebUserPasswordRequest.RequestID = dtrDataRow("RequestID")
                        ' A null RequestDateTime leaves the property at its default instead of
                        ' failing the row.
                        If Not IsDBNull(dtrDataRow("RequestDateTime")) Then
                            newWebUserPasswordRequest.RequestDateTime = dtrDataRow("RequestDateTime")
                        End If

                        lstWebUserPasswordRequests.Add(newWebUserPasswordRequest)

                        dtrDataRow = Nothing
                    Next
                Case Else
                    ' no records - just exit
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return lstWebUserPasswordRequests
    End Function

    ''' <summary>
    ''' Update the database record with the information from the provided instance.
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">Stucture to be saved in the database.</param>
    ''' <returns>True if there were no problems.</returns>
    Public Shared Function UpdateWebUserPasswordRequest(ByVal typWebUserPasswordRequest As cls_WebUserPasswordRequest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Update_WebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
            ' blnOK also carries the commit result, so a failed commit falls into the rollback
            ' below.
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If blnOK = True Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            ' Any exception after BeginTransaction ends up here, where the transaction is rolled
            ' back and the error reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function

    ''' <summary>
    ''' Create a new database record using the provided instance.
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">Stucture to be saved in the database.</param>
    ''' <returns>True if there were no problems.</returns>
    Public Shared Function InsertWebUserPasswordRequest(ByVal typWebUserPasswordRequest As cls_WebUserPasswordRequest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Insert_WebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If blnOK = True Then
                typWebUserPasswordRequest.ID = typConnection.dbcConnector.Identity
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Only the insert path clears the connector's stored error after reporting it.
                ' Update and Delete leave it set.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function

    ''' <summary>
    ''' Save the current version of this record (overwriting the existing one if present)
    ''' </summary>
    Public Shared Function SaveWebUserPasswordRequest(ByVal typWebUserPasswordRequest As cls_WebUserPasswordRequest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        ' Existence is judged by the lookup returning a non-zero ID, which relies on the not-found
        ' instance having ID 0. The lookup runs outside the write's transaction.
        If GetWebUserPasswordRequest(typWebUserPasswordRequest.ID, typConnection).ID = 0 Then
            ' doesn't exist - insert the new record
            blnOK = InsertWebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
        Else
            ' already exists - update it
            blnOK = UpdateWebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
        End If
        Return blnOK
    End Function

    ''' <summary>
    ''' Delete the appropriate record from the database.
    ''' </summary>
    ''' <param name="typWebUser">Webuser structure containing record to be deleted.</param>
    ''' <returns>True if there were no problems.</returns>
    Public Shared Function DeleteWebUserPasswordRequests(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""
        Try
            typConnection.dbcConnector.BeginTransaction()
            ' Passing a cls_WebUser selects the overload that deletes every request of that user,
            ' not a single request.
            strSQL = GetSQL_Delete_WebUserPasswordRequest(typWebUser, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If blnOK = True Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function

    ''' <summary>
    ''' Generates an insert string for the provided object.
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">Object containing details to be inserted</param>
    ''' <returns>SQL insert string</returns>
    Public Shared Function GetSQL_Insert_WebUserPasswordRequest(ByVal typWebUserPasswordRequest As cls_WebUserPasswordRequest, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWebUserPasswordRequest
                ' The ID column is not written, and this call does not set the instance's ID.
                strSQL = " INSERT INTO [WebUserPasswordRequest] "
                strSQL &= " ( "
                strSQL &= "  [WebUserID] "
                strSQL &= ", [RequestID] "
                strSQL &= ", [RequestDateTime] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .WebUserID
                ' RequestID is written as a quoted string literal.
                strSQL &= ", '" & .RequestID.ToString & "'"
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.RequestDateTime)
                strSQL &= " ) "
            End With
        Catch excError As Exception
            ' On failure, a call to the LogCriticalError procedure is returned in place of a
            ' partial statement, so the caller still executes something that records the method
            ' name.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Generates an update string for the provided object.
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">Object containing details to be updated</param>
    ''' <returns>SQL update string</returns>
    Public Shared Function GetSQL_Update_WebUserPasswordRequest(ByVal typWebUserPasswordRequest As cls_WebUserPasswordRequest, _
    ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWebUserPasswordRequest
                strSQL = " UPDATE [WebUserPasswordRequest] "
                strSQL &= " SET "
                strSQL &= " [WebUserID] = " & .WebUserID
                strSQL &= ", [RequestID] = '" & .RequestID.ToString & "'"
                strSQL &= ", [RequestDateTime] = " & typConnection.dbcConnector.Date2SQL(.RequestDateTime)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' Only the row whose ID matches is changed. An ID with no row changes nothing.
                strSQL &= .ID
            End With
        Catch excError As Exception
            ' Same fallback as the insert builder: the caller executes the logging procedure
            ' instead.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a delete for one request, matched by its ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WebUserPasswordRequest(ByVal typWebUserPasswordRequest As cls_WebUserPasswordRequest, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String
        Try
            strSQL = " DELETE [WebUserPasswordRequest] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typWebUserPasswordRequest.ID
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a delete for every request whose WebUserID matches the given user.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WebUserPasswordRequest(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [WebUserPasswordRequest] "
            strSQL &= " WHERE "
            strSQL &= " [WebUserID] = " & typWebUser.ID
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Generates a GetWebUserPasswordRequest() string for the given ID 
    ''' </summary>
    ''' <param name="sCondition">Field name by which this object is to be selected.</param>
    ''' <returns>SQL select string</returns>
    Public Shared Function GetSQL_WebUserPasswordRequest(ByVal typConnection As clsConnectionVars, _
        Optional ByVal sCondition As String = "") As String
        Dim strSQL As String
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [WebUserID] "
            strSQL &= ", [RequestID] "
            strSQL &= ", [RequestDateTime] "
            strSQL &= " FROM [WebUserPasswordRequest] "
            ' sCondition is appended as-is, so it must carry its own leading space and WHERE
            ' keyword, for example " WHERE [ID] = 7". An empty string selects every row.
            strSQL &= sCondition
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns a populated instance of the cls_WebUserPasswordRequest class with data from the 
    ''' row identified by the given value of the ID field.
    ''' </summary>
    ''' <param name="lWebUserPasswordRequestID">ID field identifying the webuserpasswordrequest
    ''' to be read.</param>
    ''' <returns>Populated webuserpasswordrequest object, empty object if error.</returns>
    Public Shared Function GetWebUserPasswordRequest(ByVal lWebUserPasswordRequestID As Long, ByVal typConnection As clsConnectionVars) As cls_WebUserPasswordRequest
        Dim typWebUserPasswordRequest As New cls_WebUserPasswordRequest
        Try
            ' Calls the string overload. For example, ID 42 gives the clause " WHERE [ID] = 42".
            typWebUserPasswordRequest = GetWebUserPasswordRequest(" WHERE [ID] = " & lWebUserPasswordRequestID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typWebUserPasswordRequest
    End Function

    ''' <summary>
    ''' Returns a populated instance of the cls_WebUserPasswordRequest class with data from the 
    ''' row identified by the given search criteria.
    ''' </summary>
    ''' <param name="sSearchClause">Search criteria identifying the appropriate webuserpasswordrequest.</param>
    ''' <returns>Populated webuserpasswordrequest object, empty object if error.</returns>
    Public Shared Function GetWebUserPasswordRequest(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WebUserPasswordRequest
        Try
            Dim strSQL As String = GetSQL_WebUserPasswordRequest(typConnection, sSearchClause)
            Dim lstWebUserPasswordRequests As List(Of cls_WebUserPasswordRequest) = _
            Populate_WebUserPasswordRequestList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            ' When several rows match, only the first is returned. No match gives a new empty
            ' instance.
            If lstWebUserPasswordRequests.Count > 0 Then
                Return lstWebUserPasswordRequests(0)
            Else
                Return New cls_WebUserPasswordRequest
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return New cls_WebUserPasswordRequest
    End Function

End Class
