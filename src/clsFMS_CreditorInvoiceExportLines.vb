Imports CentralHandlerLibrary
''' <summary>
''' Reads and writes FMS_CreditorInvoiceExportLines rows. Each row holds an ID, a HeaderID and a
''' CreditorInvID.
''' </summary>
Public Class clsFMS_CreditorInvoiceExportLines

    ''' <summary>
    ''' Function used to Populate the cls_FMS_CreditorInvoiceExportLines class.
    ''' </summary>
    ''' <param name="dtsDataset">Contains the dataset that will be used to populate the class.</param>
    ''' <param name="lRow">Optional parameter stating which row in the structure is to be populated. If this parameter is not supplied, it will default to the first row.</param>
    ''' <returns>Populated cls_FMS_CreditorInvoiceExportLines class</returns>
    Friend Shared Function Populate_FMS_CreditorInvoiceExportLines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoiceExportLines
        ' An empty dataset or an error state leaves this new, unpopulated instance as the result.
        Dim typReturn As New cls_FMS_CreditorInvoiceExportLines
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    ' Do nothing. The cls_FMS_CreditorInvoiceExportLines will be return when the function exits.
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first table is read, and lRow is narrowed to Integer. A row index
                    ' past the end, or a value beyond Integer range, throws. The Catch reports it
                    ' and the unpopulated instance is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Each column is cast with CLng. A DBNull in a later column throws after
                        ' earlier fields are set, so a partly filled instance is returned.
                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.HeaderID = CLng(.Item("HeaderID"))
                        typReturn.CreditorInvID = CLng(.Item("CreditorInvID"))
                    End With
                ' DatasetIsEmpty signalled an error, so the connector's stored exception is
                ' reported rather than a thrown one.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Function used to update data for the cls_FMS_CreditorInvoiceExportLines class
    ''' </summary>
    ''' <param name="typFMS_CreditorInvoiceExportLines">Populated cls_FMS_CreditorInvoiceExportLines class.</param>
    ''' <returns>True or False depending on success state.</returns>
    Friend Shared Function UpdateFMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, ByVal typConnection As clsConnectionVars) As Boolean
        ' Preset to False so that an exception caught below leaves the result False.
        UpdateFMS_CreditorInvoiceExportLines = False
        Try
            Dim sSQL As String = ""
            sSQL = clsFMS_CreditorInvoiceExportLines.GetSQL_Update_FMS_CreditorInvoiceExportLines(typFMS_CreditorInvoiceExportLines, typConnection)
            ' When the SQL builder failed, sSQL holds the LogCriticalError call, and that call is
            ' what gets executed here.
            UpdateFMS_CreditorInvoiceExportLines = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateFMS_CreditorInvoiceExportLines = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Function used to insert data for the cls_FMS_CreditorInvoiceExportLines class.
    ''' </summary>
    ''' <param name="typFMS_CreditorInvoiceExportLines">Populated cls_FMS_CreditorInvoiceExportLines class.</param>
    ''' <returns>True or False depending on success state.</returns>
    Friend Shared Function InsertFMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, ByVal typConnection As clsConnectionVars) As Boolean
        InsertFMS_CreditorInvoiceExportLines = False
        Try
            Dim sSQL As String = ""
            sSQL = clsFMS_CreditorInvoiceExportLines.GetSQL_Insert_FMS_CreditorInvoiceExportLines(typFMS_CreditorInvoiceExportLines, typConnection)
            ' When the SQL builder failed, sSQL holds the LogCriticalError call, and that call is
            ' what gets executed here.
            InsertFMS_CreditorInvoiceExportLines = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertFMS_CreditorInvoiceExportLines = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Function used to get the sSQL string for inserting data for the cls_FMS_CreditorInvoiceExportLines class
    ''' </summary>
    ''' <param name="typFMS_CreditorInvoiceExportLines">Populated cls_FMS_CreditorInvoiceExportLines class.</param>
    ''' <returns>String to insert record into FMS_CreditorInvoiceExportLines table</returns>
    Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_FMS_CreditorInvoiceExportLines = ""
        Try
            With typFMS_CreditorInvoiceExportLines
                ' ID is left out of the column list, so any value in .ID is ignored on insert.
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = " INSERT INTO [FMS_CreditorInvoiceExportLines] "
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & " ( "
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & "  [HeaderID] "
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & ", [CreditorInvID] "
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & " ) "
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & " VALUES "
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & " ( "
                ' The Long values are appended unquoted. For example, HeaderID 12 and
                ' CreditorInvID 345 give " VALUES  (   12, 345 ) ".
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & "  " & .HeaderID
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & ", " & .CreditorInvID
                GetSQL_Insert_FMS_CreditorInvoiceExportLines = GetSQL_Insert_FMS_CreditorInvoiceExportLines & " ) "
            End With
        Catch ex As Exception
            ' On failure the result is a call to LogCriticalError with this method's name, so a
            ' caller that executes the string logs the failure instead of running partial SQL.
            GetSQL_Insert_FMS_CreditorInvoiceExportLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Function used to get the sSQL string for updating data for the cls_FMS_CreditorInvoiceExportLines class.
    ''' </summary>
    ''' <param name="typFMS_CreditorInvoiceExportLines">Populated cls_FMS_CreditorInvoiceExportLines class.</param>
    ''' <returns>String to update record on FMS_CreditorInvoiceExportLines table.</returns>
    Friend Shared Function GetSQL_Update_FMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FMS_CreditorInvoiceExportLines = ""
        Try
            With typFMS_CreditorInvoiceExportLines
                ' Both HeaderID and CreditorInvID are rewritten on the row whose ID equals .ID.
                ' For example, ID 7 ends the statement with " WHERE  [ID]  = 7".
                GetSQL_Update_FMS_CreditorInvoiceExportLines = " UPDATE [FMS_CreditorInvoiceExportLines] "
                GetSQL_Update_FMS_CreditorInvoiceExportLines = GetSQL_Update_FMS_CreditorInvoiceExportLines & " SET "
                GetSQL_Update_FMS_CreditorInvoiceExportLines = GetSQL_Update_FMS_CreditorInvoiceExportLines & "  [HeaderID] = " & .HeaderID
                GetSQL_Update_FMS_CreditorInvoiceExportLines = GetSQL_Update_FMS_CreditorInvoiceExportLines & ", [CreditorInvID] = " & .CreditorInvID
                GetSQL_Update_FMS_CreditorInvoiceExportLines = GetSQL_Update_FMS_CreditorInvoiceExportLines & " WHERE "
                GetSQL_Update_FMS_CreditorInvoiceExportLines = GetSQL_Update_FMS_CreditorInvoiceExportLines & " [ID] "
                GetSQL_Update_FMS_CreditorInvoiceExportLines = GetSQL_Update_FMS_CreditorInvoiceExportLines & " = "
                GetSQL_Update_FMS_CreditorInvoiceExportLines = GetSQL_Update_FMS_CreditorInvoiceExportLines & .ID
            End With
        Catch ex As Exception
            ' On failure the result is a call to LogCriticalError with this method's name, so a
            ' caller that executes the string logs the failure instead of running partial SQL.
            GetSQL_Update_FMS_CreditorInvoiceExportLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Function used to get the sSQL string for deleting data for the cls_FMS_CreditorInvoiceExportLines class.
    ''' </summary>
    ''' <param name="typFMS_CreditorInvoiceExportLines">Populated cls_FMS_CreditorInvoiceExportLines class.</param>
    ''' <returns>String to delete record from FMS_CreditorInvoiceExportLines table.</returns>
    Friend Shared Function GetSQL_Delete_FMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_FMS_CreditorInvoiceExportLines = ""
        Try
            ' Only .ID is used. T-SQL accepts DELETE without FROM.
            GetSQL_Delete_FMS_CreditorInvoiceExportLines = " DELETE [FMS_CreditorInvoiceExportLines] "
            GetSQL_Delete_FMS_CreditorInvoiceExportLines = GetSQL_Delete_FMS_CreditorInvoiceExportLines & " WHERE "
            GetSQL_Delete_FMS_CreditorInvoiceExportLines = GetSQL_Delete_FMS_CreditorInvoiceExportLines & " [ID] = " & typFMS_CreditorInvoiceExportLines.ID
        Catch ex As Exception
            ' On failure the result is a call to LogCriticalError with this method's name.
            GetSQL_Delete_FMS_CreditorInvoiceExportLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the sSQL string to return data from the cls_FMS_CreditorInvoiceExportLines class
    ''' </summary>
    ''' <param name="sCondition">Optional: A string defining the search criteria for the SQL</param>
    ''' <returns>String to access record(s) from FMS_CreditorInvoiceExportLines table.</returns>
    Friend Shared Function GetSQL_FMS_CreditorInvoiceExportLines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_CreditorInvoiceExportLines = ""
        Try
            GetSQL_FMS_CreditorInvoiceExportLines = " SELECT "
            GetSQL_FMS_CreditorInvoiceExportLines = GetSQL_FMS_CreditorInvoiceExportLines & "  [ID] "
            GetSQL_FMS_CreditorInvoiceExportLines = GetSQL_FMS_CreditorInvoiceExportLines & ", [HeaderID] "
            GetSQL_FMS_CreditorInvoiceExportLines = GetSQL_FMS_CreditorInvoiceExportLines & ", [CreditorInvID] "
            GetSQL_FMS_CreditorInvoiceExportLines = GetSQL_FMS_CreditorInvoiceExportLines & " FROM [FMS_CreditorInvoiceExportLines] "
            ' sCondition is appended right after the table name, so it must carry its own leading
            ' space and keyword, e.g. " WHERE [HeaderID] = 5". An empty condition selects every
            ' row.
            GetSQL_FMS_CreditorInvoiceExportLines = GetSQL_FMS_CreditorInvoiceExportLines & sCondition
        Catch ex As Exception
            ' On failure the result is a call to LogCriticalError, which GetDataSet then runs in
            ' place of the select.
            GetSQL_FMS_CreditorInvoiceExportLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Function used to get an instance of the cls_FMS_CreditorInvoiceExportLines class
    ''' </summary>
    ''' <param name="lFMS_CreditorInvoiceExportLinesID">Required: ID field of FMS_CreditorInvoiceExportLines table.</param>
    ''' <returns>Populated cls_FMS_CreditorInvoiceExportLines class, structured according to the selection criteria.</returns>
    Friend Shared Function GetFMS_CreditorInvoiceExportLines(ByVal lFMS_CreditorInvoiceExportLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceExportLines
        GetFMS_CreditorInvoiceExportLines = New cls_FMS_CreditorInvoiceExportLines
        Try
            ' Delegates to the clause overload, which builds " WHERE [ID] = n".
            GetFMS_CreditorInvoiceExportLines = GetFMS_CreditorInvoiceExportLines(" WHERE [ID] = " & lFMS_CreditorInvoiceExportLinesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an instance of the cls_FMS_CreditorInvoiceExportLines class.
    ''' </summary>
    ''' <param name="sSearchClause">Required: sSearchClause string containing condition used to select FMS_CreditorInvoiceExportLines records.</param>
    ''' <returns>Populated cls_FMS_CreditorInvoiceExportLines class, structured according to the selection criteria.</returns>
    Friend Shared Function GetFMS_CreditorInvoiceExportLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceExportLines
        GetFMS_CreditorInvoiceExportLines = New cls_FMS_CreditorInvoiceExportLines
        Try
            Dim sSQL As String = ""
            sSQL = clsFMS_CreditorInvoiceExportLines.GetSQL_FMS_CreditorInvoiceExportLines(typConnection, sSearchClause)
            ' Only the first returned row is populated, even when the clause matches several lines
            ' of a batch.
            GetFMS_CreditorInvoiceExportLines = clsFMS_CreditorInvoiceExportLines.Populate_FMS_CreditorInvoiceExportLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
