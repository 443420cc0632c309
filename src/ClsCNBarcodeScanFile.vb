' Maps rows of the TMS_CNBarcodeScanFile table to cls_TMS_CNBarcodeScanFile objects and builds the
' SQL that selects, inserts, updates and deletes them. Reads flow from GetCNBarcodeScanFile by ID
' to the clause overload, then through GetSQL_CNBarcodeScanFile and GetDataSet into
' Populate_CNBarcodeScanFile. Inserts run the header row, its lines, an optional item-detail scan
' update and the file save inside one transaction on the shared dbcConnector, and commit only if
' every step succeeds. Failures go to chlHandler.Err_Handler, and the method returns an empty
' object, False or fallback SQL instead of throwing. GetDetails serves AdvancedTextBox lookups
' through the handler's DatabaseObject.
Imports CentralHandlerLibrary.HandlerInterfaces
Imports CentralHandlerLibrary.Handler
Imports DBConnector.DBConnection

''' <summary>
''' All data-access members are Shared and take their connection per call; only GetDetails is an
''' instance member, because the iGetDetails interface requires one.
''' </summary>
Public Class clsCNBarcodeScanFile
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns a new default object when the dataset is empty or errors, so callers cannot tell
    ''' "not found" from "failed" by the result alone. lRow selects which row of the first table is
    ''' read, and defaults to the first row.
    ''' </summary>
    Public Shared Function Populate_CNBarcodeScanFile(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_CNBarcodeScanFile
        Dim styCNBarcodeScanFile As New cls_TMS_CNBarcodeScanFile
        Dim rowCNBarcodeScanFile As DataRow
        Try
            ' Is there any data in the Datatable?'
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    ' do nothing'
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is narrowed with CInt, and an index past the last row raises an
                    ' exception that the Catch below reports, returning the still-empty object.
                    rowCNBarcodeScanFile = dtsDataset.Tables(0).Rows(CInt(lRow))
                    ' Fill Data Properties'
                    With styCNBarcodeScanFile
                        ' ID and the two location fields are assigned without a DBNull check,
                        ' unlike DateCreated, so these columns are expected to hold values.
                        .ID = rowCNBarcodeScanFile.Item("ID")
                        .LocationRefTypeID = rowCNBarcodeScanFile.Item("LocationRefTypeID")
                        .LocationRefID = rowCNBarcodeScanFile.Item("LocationRefID")
                        .Filename = rowCNBarcodeScanFile.Item("Filename").ToString
                        ' A NULL DateCreated leaves the property at its default value.
                        If Not IsDBNull(rowCNBarcodeScanFile.Item("DateCreated")) Then .DateCreated = rowCNBarcodeScanFile.Item("DateCreated")
                    End With
                    rowCNBarcodeScanFile = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return styCNBarcodeScanFile
    End Function

    ''' <summary>
    ''' Runs a single statement with ExecSQL, outside any transaction, and returns its result. A
    ''' failed execution is reported here as well as being returned as False.
    ''' </summary>
    Public Shared Function UpdateCNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = Nothing
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_CNBarcodeScanFile(typCNBarcodeScanFile, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSuccess Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Steps run in a fixed order inside one transaction: header insert, identity read, line
    ''' inserts, scan update for single scans, file save, then commit. Each step runs only if the
    ''' previous one succeeded, so the first failure skips the rest and leads to the rollback below.
    ''' </summary>
    Public Shared Function InsertCNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = Nothing
        Try
            Dim sSQL As String = ""
            ' The transaction opens before any SQL runs so the rollback below also covers the
            ' header row.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_CNBarcodeScanFile(typCNBarcodeScanFile, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess Then
                ' The new ID is written onto the object before the lines SQL is built from the
                ' same object and before the file name is prefixed with it.
                typCNBarcodeScanFile.ID = typConnection.dbcConnector.Identity()
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            If bSuccess Then
                sSQL = clsCNBarcodeScanFileLines.GetSQL_InsertLines(typCNBarcodeScanFile, typConnection) 'insert lines
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            ' The scan-status update on item details happens only when the object is flagged as a
            ' single scan. Otherwise bSuccess carries through unchanged.
            If bSuccess And typCNBarcodeScanFile._SingleScan = DBConnector.YesNoType.Yes Then
                bSuccess = clsTMS_CNItemDetail.UpdateScanned(typCNBarcodeScanFile, typConnection)
            End If
            If bSuccess Then
                'Code to save scan file
                With typCNBarcodeScanFile
                    ' The stored file name is prefixed with the new ID. For example, ID 57 and
                    ' "scan.pdf" give "57.scan.pdf". The change is made on the caller's object in
                    ' place.
                    .ScanFile.Filename = .ID & "." & .ScanFile.Filename
                    ' The file is saved before the commit, so a failed save rolls back the
                    ' database rows instead of leaving a record with no file.
                    bSuccess = typConnection.chlHandler.ServerInterface.SaveFile(.ScanFile)
                End With
            End If
            ' Commit is attempted only after every earlier step succeeded. A failed commit also
            ' falls into the rollback branch.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            If Not bSuccess Then
                ' After a rollback the object still holds the ID and the prefixed file name
                ' assigned above.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
        Catch ex As Exception
            bSuccess = False
            ' Exceptions from any step also roll back the open transaction before being reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns an empty string when Filename is empty. ID is left out because the database assigns
    ''' it, and DateCreated is set by the server's getdate(), ignoring the object's own DateCreated.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typCNBarcodeScanFile
                'Verify Data integrity'
                If .Filename = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Filename] cannot be empty.", MsgBoxStyle.Critical) : Return sSQL
                sSQL = " INSERT INTO [TMS_CNBarcodeScanFile] "
                sSQL &= " ( "
                sSQL &= "  [LocationRefTypeID] "
                sSQL &= ", [LocationRefID] "
                sSQL &= ", [Filename] "
                sSQL &= ", [DateCreated] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The numeric location fields are concatenated unquoted, while the file name goes
                ' through Str2SQL.
                sSQL &= "  " & .LocationRefTypeID
                sSQL &= ", " & .LocationRefID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Filename)
                sSQL &= ", " & "getdate() " 'make it today'
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller receives a statement that runs the LogCriticalError
            ' procedure with this method's name, so executing the result still logs the failure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites all four data columns of the row matched by ID, including DateCreated, which is
    ''' formatted by Date2SQL. An empty Filename yields an empty string, as the insert does.
    ''' </summary>
    Public Shared Function GetSQL_Update_CNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typCNBarcodeScanFile
                'Verify Data integrity'
                If .Filename = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Filename] cannot be empty.", MsgBoxStyle.Critical) : Return sSQL
                sSQL = " UPDATE [TMS_CNBarcodeScanFile] "
                sSQL &= " SET "
                sSQL &= "  [LocationRefTypeID] = " & .LocationRefTypeID
                sSQL &= ",  [LocationRefID] = " & .LocationRefID
                sSQL &= ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
                sSQL &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Keys the delete on ID alone and does no validation of other fields.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_CNBarcodeScanFile] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typCNBarcodeScanFile.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as given right after the FROM clause, so it must carry its own WHERE
    ''' or ORDER BY keyword, or be empty to select every row.
    ''' </summary>
    Public Shared Function GetSQL_CNBarcodeScanFile(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [LocationRefTypeID] "
            sSQL &= ", [LocationRefID] "
            sSQL &= ", [Filename] "
            sSQL &= ", [DateCreated] "
            sSQL &= " FROM [TMS_CNBarcodeScanFile] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the clause overload.
    ''' </summary>
    Public Shared Function GetCNBarcodeScanFile(ByVal lCNBarcodeScanFileID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNBarcodeScanFile
        Dim typCNBarcodeScanFile As New cls_TMS_CNBarcodeScanFile
        Try
            typCNBarcodeScanFile = GetCNBarcodeScanFile(" WHERE [ID] = " & lCNBarcodeScanFileID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCNBarcodeScanFile
    End Function

    ''' <summary>
    ''' Only the first returned row is mapped, even when the clause matches several rows.
    ''' </summary>
    Public Shared Function GetCNBarcodeScanFile(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNBarcodeScanFile
        Dim typCNBarcodeScanFile As New cls_TMS_CNBarcodeScanFile
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CNBarcodeScanFile(sSearchClause, typConnection)
            typCNBarcodeScanFile = Populate_CNBarcodeScanFile(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCNBarcodeScanFile
    End Function

#Region "iGetDetails"
    ''' <summary>
    ''' Resolves a lookup by exact ID, or by file name for both the Code and the Description search
    ''' fields, and writes the found ID and file name back through the ByRef arguments. Returns True
    ''' only for exactly one match.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' For name searches the query is wrapped in a TOP 2 subquery, because two rows are
                ' enough to tell a unique match from several.
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [TMS_CNBarcodeScanFile].[ID] "
            sSQL = sSQL & ", [TMS_CNBarcodeScanFile].[FileName] "

            sSQL = sSQL & " FROM [TMS_CNBarcodeScanFile] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " WHERE [TMS_CNBarcodeScanFile].[ID] = " & lID
            Else
                'SELECT GENERAL STATEMENT'
                sSQL = sSQL & " ) As [TMS_CNBarcodeScanFile] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' Code and Description both compare against FileName, since the file name
                        ' is the only text column returned.
                        sSQL = sSQL & " FileName = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case AdvancedTextBox.eSearchField.Description
                        sSQL = sSQL & " FileName = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                    Case Else
                End Select
            End If

            Dim DS As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(DS)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    GetDetails = False
                    Exit Function
                Case DBConnector.TrueFalseErrorType.True
                    'Invalid Code/Description'
                    GetDetails = False
                    Exit Function
                Case DBConnector.TrueFalseErrorType.False
                    'Record(s) Exist'
                    If DS.Tables(0).Rows.Count > 1 Then
                        ' For example, two rows with the same file name return two rows here, so
                        ' the lookup fails and the ByRef values are left untouched.
                        GetDetails = False  'Multiple Records Exist'
                    Else
                        'Record Exists, Populate TextBoxes'
                        sCode = DS.Tables(0).Rows(0).Item("FileName")
                        ' Code and description are both filled from FileName, so either box shows
                        ' the file name.
                        sDescription = DS.Tables(0).Rows(0).Item("FileName")
                        lID = DS.Tables(0).Rows(0).Item("ID")

                        GetDetails = True
                    End If
                    Exit Function
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception or a DatasetIsEmpty result outside its three known
        ' values, because every case above exits the function.
        GetDetails = False
    End Function
#End Region

End Class
