''' <summary>
''' Maps rows of the WMS_ConsolChargeDoc table to and from cls_WMS_ConsolChargeDoc objects by
''' building SQL text and running it through the connector held in the passed clsConnectionVars. A
''' read starts at GetWMS_ConsolChargeDoc (by ID), which passes to the search-clause overload. That
''' overload gets its SELECT from GetSQL_WMS_ConsolChargeDoc, fetches a DataSet through GetDataSet
''' and hands it to Populate_WMS_ConsolChargeDoc. Insert and Update each take their statement from
''' the matching GetSQL_ builder, while the Delete builder only returns text for a caller to run.
''' Every method catches its own exceptions and reports them through chlHandler.Err_Handler with the
''' method name. Callers therefore get a possibly unfilled object, False, or a LogCriticalError
''' statement instead of an exception.
''' </summary>
Public Class clsWMSConsolChargeDoc
    ''' <summary>
    ''' Fills a new object from row lRow of the first table only when DatasetIsEmpty answers False.
    ''' On True the object keeps its defaults (ID 0), and on Error the connector's stored exception
    ''' is reported.
    ''' </summary>
    Public Shared Function Populate_WMS_ConsolChargeDoc(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_ConsolChargeDoc
        Dim typWMS_ConsolChargeDoc As New cls_WMS_ConsolChargeDoc
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' Values are converted implicitly from Object, so a DBNull in any of these
                    ' columns, or an lRow past the last row, throws into the Catch and leaves the
                    ' object filled only up to the failing field.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typWMS_ConsolChargeDoc.ID = .Item("ID")
                        typWMS_ConsolChargeDoc.ConsolChargeID = .Item("ConsolChargeID")
                        typWMS_ConsolChargeDoc.DocumentID = .Item("DocumentID")
                        typWMS_ConsolChargeDoc.DocumentType = .Item("DocumentType")
                    End With
                Case DBConnector.TrueFalseErrorType.True
                    'Do nothing
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ConsolChargeDoc
    End Function
    ''' <summary>
    ''' ExecSQL's Boolean is both the result and the trigger for reporting the connector's last
    ''' error. Because the result starts as False, an exception while building or running the
    ''' statement also returns False.
    ''' </summary>
    Public Shared Function UpdateWMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, ByVal typConnection As clsConnectionVars) As Boolean
        Dim iReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_WMS_ConsolChargeDoc(typWMS_ConsolChargeDoc, typConnection)
            iReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            If iReturnValue = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iReturnValue
    End Function
    ''' <summary>
    ''' Unlike Update, this runs the statement through ExecTransaction and returns its Boolean
    ''' as-is; only an exception is passed to Err_Handler here.
    ''' </summary>
    Public Shared Function InsertWMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, ByVal typConnection As clsConnectionVars) As Boolean
        Dim iReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_ConsolChargeDoc(typWMS_ConsolChargeDoc, typConnection)
            iReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iReturnValue
    End Function
    ''' <summary>
    ''' The ID column is left out, so the object's ID is not written. The numeric fields are
    ''' concatenated as plain numbers, e.g. ConsolChargeID 12, DocumentID 345 and DocumentType 2
    ''' give a VALUES list of 12, 345, 2.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ConsolChargeDoc

                sSQL = " INSERT INTO [WMS_ConsolChargeDoc] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ConsolChargeID] "
                sSQL = sSQL & ", [DocumentID] "
                sSQL = sSQL & ", [DocumentType] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .ConsolChargeID
                sSQL = sSQL & ", " & .DocumentID
                sSQL = sSQL & ", " & .DocumentType
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' On failure the returned text becomes a LogCriticalError call naming this method, so
            ' a caller that executes the result runs that call rather than a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Rewrites all three data columns of the row whose ID equals the object's ID. An object that
    ''' was never loaded still has ID 0, so the clause then reads [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ConsolChargeDoc

                sSQL = " UPDATE [WMS_ConsolChargeDoc] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ConsolChargeID] = " & .ConsolChargeID
                sSQL = sSQL & ", [DocumentID] = " & .DocumentID
                sSQL = sSQL & ", [DocumentType] = " & .DocumentType
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only the object's ID is read. The statement is returned for the caller to run, since no
    ''' method in this class executes a delete.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_ConsolChargeDoc] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typWMS_ConsolChargeDoc.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, so it must carry its own keyword,
    ''' e.g. " WHERE [ConsolChargeID] = 12"; the default empty string selects every row. These
    ''' column names are the ones Populate_WMS_ConsolChargeDoc reads, so the two must change
    ''' together.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ConsolChargeDoc(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ConsolChargeID] "
            sSQL = sSQL & ", [DocumentID] "
            sSQL = sSQL & ", [DocumentType] "
            sSQL = sSQL & " FROM [WMS_ConsolChargeDoc] " & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds " WHERE [ID] = " plus the number, e.g. " WHERE [ID] = 7" for 7, and delegates to the
    ''' overload that the String argument selects.
    ''' </summary>
    Public Shared Function GetWMS_ConsolChargeDoc(ByVal lWMS_ConsolChargeDocID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_ConsolChargeDoc
        Dim typWMS_ConsolChargeDoc As New cls_WMS_ConsolChargeDoc
        Try
            typWMS_ConsolChargeDoc = GetWMS_ConsolChargeDoc(" WHERE [ID] = " & lWMS_ConsolChargeDocID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ConsolChargeDoc
    End Function

    ''' <summary>
    ''' Populate is called with its default row 0, so when the clause matches several rows only the
    ''' first returned row is mapped.
    ''' </summary>
    Public Shared Function GetWMS_ConsolChargeDoc(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_ConsolChargeDoc
        Dim typWMS_ConsolChargeDoc As New cls_WMS_ConsolChargeDoc
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ConsolChargeDoc(typConnection, sSearchClause)
            typWMS_ConsolChargeDoc = Populate_WMS_ConsolChargeDoc(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ConsolChargeDoc
    End Function
End Class
