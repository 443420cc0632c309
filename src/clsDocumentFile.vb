' Loads, builds SQL for and writes DocumentFile rows, and mirrors them in a grid's DataView. A
' read runs from the ID overload to the search-clause overload, which builds a SELECT with
' GetSQL_DocumentFile and fetches a DataSet, to the DataSet overload, which maps the first row
' into a cls_DocumentFile. Writes build SQL text with the GetSQL_* builders and run it either
' through the connector's transaction calls or through clsCommonFunctions.CompleteTransaction.
' Each method catches its own exceptions and reports them through
' typConnection.chlHandler.Err_Handler. Most then return Nothing, False, an empty string or 0
' rather than rethrowing.
Imports DBConnector

Public Class clsDocumentFile

    ''' <summary>
    ''' DatasetIsEmpty gives three outcomes. Error reports the connector's stored exception and
    ''' returns Nothing. True (no rows) returns Nothing without a report, so the return value alone
    ''' does not show whether the row was missing or the query failed.
    ''' </summary>
    Public Shared Function DocumentFile(ByVal dsDocumentFile As DataSet, _
         ByVal typConnection As clsConnectionVars) As cls_DocumentFile

        Dim oDocumentFile As New cls_DocumentFile

        Try

            Dim lngDataSetCheck As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsDocumentFile)

            If lngDataSetCheck = TrueFalseErrorType.Error Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Return Nothing

            ElseIf lngDataSetCheck = TrueFalseErrorType.True Then

                Return Nothing

            End If

            ' Only the first row of the first table is mapped, so a search clause that matches
            ' several rows silently drops the rest.
            Dim drDocumentFile As DataRow = dsDocumentFile.Tables(0).Rows(0)

            With oDocumentFile
                ' ID goes through CLng, so a null ID throws and ends in the Catch. The other
                ' numeric columns go through Val on ToString, and a DBNull turns into an empty
                ' string and then 0; for example, a null Version loads as 0.
                .ID = CLng(drDocumentFile.Item("ID"))
                .ReferenceID = Val(drDocumentFile.Item("ReferenceID").ToString)
                .LocalName = drDocumentFile.Item("LocalName").ToString
                .NameOnServer = drDocumentFile.Item("NameOnServer").ToString
                .DocumentFileType = drDocumentFile.Item("DocumentFileType").ToString
                .Description = drDocumentFile.Item("Description").ToString
                ' The dates are guarded against DBNull, so a null SavedDate or LastUpdated leaves
                ' the field at the Date type's default value.
                If IsDBNull(drDocumentFile.Item("SavedDate")) = False Then
                    .SavedDate = CDate(drDocumentFile.Item("SavedDate").ToString)
                End If
                .Version = Val(drDocumentFile.Item("Version").ToString)
                ' Val yields a Double, which CType converts to the YesNoType enum by its numeric
                ' value.
                .Active = CType(Val(drDocumentFile.Item("Active").ToString), YesNoType)
                If IsDBNull(drDocumentFile.Item("LastUpdated")) = False Then
                    .LastUpdated = CDate(drDocumentFile.Item("LastUpdated").ToString)
                End If

            End With

            Return oDocumentFile

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds the WHERE clause from the numeric ID, so no quoting is needed. The search-clause
    ''' overload can return Nothing, which is passed straight through. Only if an exception reaches
    ''' this Catch does the caller get the fresh object with ID 0.
    ''' </summary>
    Public Shared Function DocumentFile(ByVal lDocumentFileID As Long,
            ByVal typConnection As clsConnectionVars) As cls_DocumentFile

        Dim oDocumentFile As New cls_DocumentFile

        Try
            oDocumentFile = DocumentFile(" WHERE [ID] = " & lDocumentFileID, typConnection)

            Return oDocumentFile

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)


        End Try

        Return oDocumentFile

    End Function

    ''' <summary>
    ''' sSearchClause is appended after FROM exactly as given, so it needs its own leading space and
    ''' keyword; " WHERE [ID] = 42" gives "... FROM [DocumentFile]  WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function DocumentFile(ByVal sSearchClause As String, _
           ByVal typConnection As clsConnectionVars) As cls_DocumentFile

        Dim oDocumentFile As New cls_DocumentFile

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_DocumentFile(sSearchClause, typConnection)
            oDocumentFile = DocumentFile(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            Return oDocumentFile

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing


        End Try

    End Function

    ''' <summary>
    ''' The grid's DataSource must be a DataView; any other source fails the CType and is reported.
    ''' The new row's ID and LastUpdated columns are not copied and are left to the table's
    ''' defaults.
    ''' </summary>
    Public Shared Sub AddToGrid(ByVal grd As ICSGrid.DBGrid, _
            ByVal oDocumentFile As cls_DocumentFile, _
            ByVal typConnection As clsConnectionVars)

        Try

            Dim dsTable As DataTable = CType(grd.DataSource, DataView).Table
            Dim dr As DataRow = dsTable.NewRow()

            'Fill the data row with the values from the document file

            With oDocumentFile
                dr.Item("ReferenceID") = .ReferenceID
                dr.Item("DocumentFileType") = .DocumentFileType
                dr.Item("LocalName") = .LocalName
                dr.Item("NameOnServer") = .NameOnServer
                dr.Item("Description") = .Description
                ' SavedDate is copied even if it was never set, so an unset date appears as the
                ' Date default.
                dr.Item("SavedDate") = .SavedDate
                dr.Item("Version") = .Version
                dr.Item("Active") = .Active
            End With

            'Add the new data row to the data table

            dsTable.Rows.Add(dr)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub


    ''' <summary>
    ''' The view is sorted on ID so that DataView.Find can search that column. Find returns -1 when
    ''' no row matches, Delete(-1) throws, and the error is reported. The sort stays applied to the
    ''' grid's view afterwards.
    ''' </summary>
    Public Shared Sub RemoveFromGrid(ByVal grd As ICSGrid.DBGrid,
            ByVal DocID As Long, ByVal typConnection As clsConnectionVars)

        Try

            Dim dv As DataView = CType(grd.DataSource, DataView)
            dv.Sort = "ID"
            Dim iRow As Integer = dv.Find(DocID)
            dv.Delete(iRow)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' DocID is used as a row position in the view, not matched against the ID column. DocID 0 is
    ''' the first row in the view's current order, which depends on any sort already applied. ID is
    ''' not copied, so the returned object has ID 0, and SaveDocumentFile would insert it as a new
    ''' record. A DBNull in any column fails its CType and the method returns Nothing.
    ''' </summary>
    Public Shared Function RetrieveFromGrid(ByVal grd As ICSGrid.DBGrid, _
            ByVal DocID As Long, _
            ByVal typConnection As clsConnectionVars) As cls_DocumentFile

        Try

            Dim oDocumentFile As New cls_DocumentFile
            Dim dr As DataRowView = CType(grd.DataSource, DataView).Item(DocID)


            oDocumentFile.ReferenceID = CType(dr.Item("ReferenceID"), Long)
            oDocumentFile.DocumentFileType = CType(dr.Item("DocumentFileType"), String)
            oDocumentFile.LocalName = CType(dr.Item("LocalName"), String)
            oDocumentFile.NameOnServer = CType(dr.Item("NameOnServer"), String)
            oDocumentFile.Description = CType(dr.Item("Description"), String)
            oDocumentFile.SavedDate = CType(dr.Item("SavedDate"), Date)
            oDocumentFile.Version = CType(dr.Item("Version"), Integer)
            oDocumentFile.Active = CType(dr.Item("Active"), YesNoType)

            Return oDocumentFile

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' The SQL is built before the transaction is opened. The transaction is committed only if
    ''' ExecTransaction succeeds, and the commit's own result becomes the return value. On failure
    ''' it rolls back and reports the connector's error only if one is stored.
    ''' </summary>
    Public Shared Function UpdateDocumentFile(ByVal oDocumentFile As cls_DocumentFile,
           ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False

        Try

            Dim szSQL As String = GetSQL_Update_DocumentFile(oDocumentFile, typConnection)
            typConnection.dbcConnector.BeginTransaction()
            blnReturn = typConnection.dbcConnector.ExecTransaction(szSQL)

            If blnReturn Then
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            Else
                typConnection.dbcConnector.RollbackTransaction()
                If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

            Return blnReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function InsertDocumentFile(ByVal typDocumentFile As cls_DocumentFile, _
           ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim szSQL As String = "DECLARE @DocumentFileID as Bigint " & vbNewLine
            szSQL = szSQL & GetSQL_Insert_DocumentFile(typDocumentFile, typConnection) & vbNewLine
            szSQL = szSQL & "SET @DocumentFileID = @@IDENTITY "

            If bWithinTxn = True Then
                bReturn = typConnection.dbcConnector.ExecTransaction(szSQL)
            Else
                bReturn = clsCommonFunctions.CompleteTransaction(typConnection, szSQL)
            End If

            Return bReturn

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' A Nothing argument returns False without touching the database. ID 0 selects an INSERT; the
    ''' new ID comes from the database and is not written back to the object, so a second save of
    ''' the same object inserts again. Any other ID selects an UPDATE keyed on that ID.
    ''' </summary>
    Public Shared Function SaveDocumentFile(ByVal oDocumentFile As cls_DocumentFile,
            ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Try

            If oDocumentFile Is Nothing Then Return False


            If oDocumentFile.ID = 0 Then
                sSQL = GetSQL_Insert_DocumentFile(oDocumentFile, typConnection)
            Else
                sSQL = GetSQL_Update_DocumentFile(oDocumentFile, typConnection)
            End If

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes only Active, plus a server-side LastUpdated, taken from the object. All other fields
    ''' in the row stay as they are.
    ''' </summary>
    Public Shared Function ChangeActiveStatusofDocumentFile(ByVal oDocumentFile As cls_DocumentFile,
            ByVal typConnection As clsConnectionVars) As Boolean

        Try
            If oDocumentFile Is Nothing Then Return False

            Dim sSQL As String = GetSQL_Update_ActiveField(oDocumentFile, _
                typConnection)

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Sets the state by ID without loading the record. If the ID does not exist, the UPDATE
    ''' affects no rows.
    ''' </summary>
    Public Shared Function ChangeActiveStatusofDocumentFile(ByVal FileID As Long,
        ByVal NewState As YesNoType,
        ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = GetSQL_Update_ActiveField(FileID, NewState, _
                typConnection)

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    Public Shared Function GetSQL_Update_ActiveField(ByVal oDocumentFile As cls_DocumentFile,
             ByVal typConnection As clsConnectionVars) As String

        Try

            ' The existence check and the UPDATE share one WHERE clause. For ID 7 the result is
            ' "IF EXISTS (SELECT [ID] FROM [DocumentFile] WHERE [ID] = 7 ) UPDATE [DocumentFile]
            ' SET [Active] = ... WHERE [ID] = 7".
            Dim strWHERE = " WHERE [ID] = " & oDocumentFile.ID

            GetSQL_Update_ActiveField = _
                " IF EXISTS (SELECT [ID] FROM [DocumentFile]" & strWHERE & " ) " & _
                " UPDATE [DocumentFile] " & _
                " SET [Active] = " & oDocumentFile.Active & _
                ", [LastUpdated] = GetDate()" & strWHERE

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    Public Shared Function GetSQL_Update_ActiveField(ByVal ID As Long,
            ByVal ActiveState As YesNoType,
             ByVal typConnection As clsConnectionVars) As String

        ' Unlike the object overload, this one has no IF EXISTS guard.
        Dim strWHERE = " WHERE [ID] = " & ID

        Try

            GetSQL_Update_ActiveField = _
                "" & _
                " UPDATE [DocumentFile] " & _
                " SET [Active] = " & ActiveState & _
                ", [LastUpdated] = GetDate()" & strWHERE

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Strings pass through Str2SQL and SavedDate through Date2SQL, while ReferenceID, Version and
    ''' Active are concatenated directly. ID is left out so the database assigns it. LastUpdated
    ''' comes from the server's GetDate(), not from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DocumentFile(ByVal typDocumentFile As cls_DocumentFile,
        ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String

        GetSQL_Insert_DocumentFile = ""

        Try
            With typDocumentFile
                strSQL = _
                    " INSERT INTO [DocumentFile] " & _
                               "( " & _
                               "  [ReferenceID]" & _
                               ", [LocalName]" & _
                               ", [NameOnServer]" & _
                               ", [DocumentFileType]" & _
                               ", [Description]" & _
                               ", [SavedDate]" & _
                               ", [Version]" & _
                               ", [Active]" & _
                               ", [LastUpdated]" & _
                               ") VALUES (" & _
                                      .ReferenceID & _
                                ", " & typConnection.dbcConnector.Str2SQL(.LocalName) & _
                                ", " & typConnection.dbcConnector.Str2SQL(.NameOnServer) & _
                                ",  " & typConnection.dbcConnector.Str2SQL(.DocumentFileType) & _
                                ", " & typConnection.dbcConnector.Str2SQL(.Description) & _
                                ", " & typConnection.dbcConnector.Date2SQL(.SavedDate) & _
                                ", " & .Version & _
                                ", " & .Active & _
                                ", GetDate()" & _
                               " ) "

            End With

            Return strSQL

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Every column except ID is overwritten from the object, so a partly filled object blanks the
    ''' stored values. An object with ID 0 produces "WHERE [ID] = 0".
    ''' </summary>
    Public Shared Function GetSQL_Update_DocumentFile(ByVal oDocumentFile As cls_DocumentFile,
           ByVal typConnection As clsConnectionVars) As String

        Dim result As String

        Try

            With oDocumentFile

                Dim psSQLSTATEMENT As New Text.StringBuilder(" UPDATE [DocumentFile] SET ")

                psSQLSTATEMENT.AppendFormat("[ReferenceID] = {0}, ", .ReferenceID)
                psSQLSTATEMENT.AppendFormat("[LocalName] = {0}, ", typConnection.dbcConnector.Str2SQL(.LocalName))
                psSQLSTATEMENT.AppendFormat("[NameOnServer] = {0}, ", typConnection.dbcConnector.Str2SQL(.NameOnServer))
                psSQLSTATEMENT.AppendFormat("[DocumentFileType]= {0}, ", typConnection.dbcConnector.Str2SQL(.DocumentFileType))
                psSQLSTATEMENT.AppendFormat("[Description] = {0}, ", typConnection.dbcConnector.Str2SQL(.Description))
                psSQLSTATEMENT.AppendFormat("[SavedDate] = {0}, ", typConnection.dbcConnector.Date2SQL(.SavedDate))
                psSQLSTATEMENT.AppendFormat("[Version] = {0}, ", .Version)
                psSQLSTATEMENT.AppendFormat("[Active] = {0}, ", CInt(.Active))
                psSQLSTATEMENT.AppendFormat("[LastUpdated] = GetDate() ")

                psSQLSTATEMENT.AppendFormat("WHERE [ID] = {0}", .ID)

                result = psSQLSTATEMENT.ToString()

            End With

            Return result

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so callers supply its spacing, keywords and
    ''' quoting.
    ''' </summary>
    Public Shared Function GetSQL_DocumentFile(ByVal sCondition As String,
            ByVal typConnection As clsConnectionVars) As String

        Try

            GetSQL_DocumentFile = _
                "SELECT [ID], [ReferenceID], [DocumentFileType], [LocalName], [NameOnServer], [Description]," &
                 " [SavedDate], [Version], [Active], [LastUpdated]" & _
                " FROM [DocumentFile] " & _
                sCondition

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Builds the DELETE text only, keyed on the object's ID; it does not execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DocumentFile(ByVal oDocumentFile As cls_DocumentFile,
           ByVal typConnection As clsConnectionVars) As String

        Try

            GetSQL_Delete_DocumentFile = _
                  " DELETE [DocumentFile]" & _
                  " WHERE [ID] = " & oDocumentFile.ID

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Matches LocalName exactly, after doubling single quotes; for example, O'Brien.pdf becomes
    ''' 'O''Brien.pdf'. If several rows share the name, the first row's ID is returned. A missing
    ''' row, a query error and an exception all return 0.
    ''' </summary>
    Public Shared Function GetDocumentFileID(FileName As String,
             typConnection As clsConnectionVars) As Long

        Dim dsFileRecord As DataSet
        Dim szSQL As String
        Dim RecCheck As TrueFalseErrorType

        Try
            szSQL = String.Format("SELECT ID FROM DocumentFile WHERE LocalName = '{0}'", Replace(FileName, "'", "''"))

            dsFileRecord = typConnection.dbcConnector.GetDataSet(szSQL)

            RecCheck = typConnection.dbcConnector.DatasetIsEmpty(dsFileRecord)
            If RecCheck = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                   typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return 0
            ElseIf RecCheck = TrueFalseErrorType.True Then
                Return 0
            End If

            Return dsFileRecord.Tables(0).Rows(0)("ID")

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return 0

    End Function

End Class
