' Builds and runs SQL for the FMS_DebtorPaymentNote table and maps query results into
' cls_FMS_DebtorPaymentNote objects. The GetSQL_ functions only compose statement text. Insert and
' Update pass that text to the connector's ExecSQL, and the Get functions run the SELECT through
' GetDataSet and hand the DataSet to Populate. Update, save and delete find rows by the pair
' DocumentType and DocumentRefID, while the single-ID getter filters on ID. Failures go to the
' connection's chlHandler instead of being thrown, so callers get a blank record, False, or an
' EXEC LogCriticalError string.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsDebtorPaymentNote
    ''' <summary>
    ''' Maps row lRow of the first table into a new record, defaulting to row 0. DatasetIsEmpty
    ''' returns a three-way result, and only the False case (rows present) reads the row. An lRow
    ''' past the last row throws while the row is being fetched. That exception is caught and
    ''' reported, and the blank record is returned.
    ''' </summary>
    Friend Shared Function Populate_FMS_DebtorPaymentNote(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Int64 = 0) As cls_FMS_DebtorPaymentNote
        Dim typRecord As New cls_FMS_DebtorPaymentNote
        Dim drwDataRow As DataRow
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    drwDataRow = dtsDataset.Tables(0).Rows(lRow)
                    With drwDataRow
                        typRecord.ID = CLng(.Item("ID"))
                        typRecord.DocumentType = CInt(.Item("DocumentType"))
                        typRecord.DocumentRefID = CLng(.Item("DocumentRefID"))
                        typRecord.InvoiceID = CLng(.Item("InvoiceID"))
                        typRecord.Notes = .Item("Notes").ToString
                        typRecord.PaidFlag = CInt(.Item("PaidFlag"))
                        ' LastUpdated is copied only when the column is not DBNull, so a null
                        ' leaves the record's default Date. Every other column goes through a
                        ' direct conversion.
                        If Not IsDBNull(.Item("LastUpdated")) Then typRecord.LastUpdated = CDate(.Item("LastUpdated"))
                        typRecord.LastUserID = CLng(.Item("LastUserID"))
                    End With
                    drwDataRow = Nothing
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' An empty result does nothing here, so the caller gets a new record with all
                ' default values.
                Case DBConnector.TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRecord
    End Function

    ''' <summary>
    ''' Returns exactly what ExecSQL returned. On False the connector's stored exception is also
    ''' reported. If building the SQL throws, the method returns False without running anything.
    ''' </summary>
    Friend Shared Function UpdateFMS_DebtorPaymentNote(ByVal typFMS_DebtorPaymentNote As cls_FMS_DebtorPaymentNote, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_FMS_DebtorPaymentNote(typFMS_DebtorPaymentNote, typConnection)
            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not blnReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Mirrors UpdateFMS_DebtorPaymentNote but runs the INSERT text. The result is only a success
    ''' flag, and any ID the database assigns is not read back.
    ''' </summary>
    Friend Shared Function InsertFMS_DebtorPaymentNote(ByVal typFMS_DebtorPaymentNote As cls_FMS_DebtorPaymentNote, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_FMS_DebtorPaymentNote(typFMS_DebtorPaymentNote, typConnection)
            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not blnReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' ID is left out of the column list, and LastUpdated comes from the server's getdate() rather
    ''' than the record. Notes goes through Str2SQL, while numeric fields are concatenated as they
    ''' are. For example, DocumentType 2, DocumentRefID 15, InvoiceID 7, PaidFlag 1 and LastUserID 3
    ''' give VALUES ( 2, 15, 7, &lt;Notes literal&gt;, 1, getdate() , 3 ).
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_DebtorPaymentNote(ByVal typFMS_DebtorPaymentNote As cls_FMS_DebtorPaymentNote, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_DebtorPaymentNote
                strSQL = " INSERT INTO [FMS_DebtorPaymentNote] "
                strSQL += " ( "
                strSQL += "  [DocumentType] "
                strSQL += ", [DocumentRefID] "
                strSQL += ", [InvoiceID] "
                strSQL += ", [Notes] "
                strSQL += ", [PaidFlag] "
                strSQL += ", [LastUpdated] "
                strSQL += ", [LastUserID] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & .DocumentType
                strSQL += ", " & .DocumentRefID
                strSQL += ", " & .InvoiceID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL += ", " & .PaidFlag
                strSQL += ", getdate() "
                strSQL += ", " & .LastUserID
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError naming this method.
            ' A caller that executes the string then runs that call instead of half-built SQL.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' The WHERE clause uses DocumentRefID and DocumentType, not ID, so every row with that pair is
    ''' updated. The record's ID is ignored. DocumentType and DocumentRefID are never changed by
    ''' this statement, only used to match.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_DebtorPaymentNote(ByVal typFMS_DebtorPaymentNote As cls_FMS_DebtorPaymentNote, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_DebtorPaymentNote
                strSQL = " UPDATE [FMS_DebtorPaymentNote] "
                strSQL += " SET "
                strSQL += "  [InvoiceID] = " & .InvoiceID
                strSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL += ", [PaidFlag] = " & .PaidFlag
                strSQL += ", [LastUpdated] = getdate() "
                strSQL += ", [LastUserID] = " & .LastUserID
                strSQL += " WHERE [DocumentRefID] = " & .DocumentRefID
                strSQL += " AND [DocumentType] = " & .DocumentType
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'added 19Feb2020
    Public Shared Function GetSQL_Save_FMS_DebtorPaymentNote(ByVal typPaymentNote As cls_FMS_DebtorPaymentNote, ByVal typConnection As clsConnectionVars) As String
        ' Produces one T-SQL batch that tests for a row with the same DocumentType and
        ' DocumentRefID. It runs the UPDATE text when one exists and the INSERT text otherwise, so
        ' the choice is made on the server when the batch executes. Unlike the other builders it
        ' is Public and executes nothing itself.
        Dim strSQL As String = ""
        Try
            strSQL = " IF EXISTS(SELECT ID FROM FMS_DebtorPaymentNote WHERE DocumentType = " & typPaymentNote.DocumentType
            strSQL += " AND DocumentRefID = " & typPaymentNote.DocumentRefID & ")" & vbNewLine
            strSQL += " BEGIN " & vbNewLine
            ' If either nested builder fails, its LogCriticalError text is what lands inside the
            ' BEGIN/END block.
            strSQL += GetSQL_Update_FMS_DebtorPaymentNote(typPaymentNote, typConnection) & vbNewLine
            strSQL += " END ELSE" & vbNewLine
            strSQL += " BEGIN " & vbNewLine
            strSQL += GetSQL_Insert_FMS_DebtorPaymentNote(typPaymentNote, typConnection) & vbNewLine
            strSQL += " END " & vbNewLine
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes every row matching the document type and document ID pair, the same key that the
    ''' update and save statements use.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_DebtorPaymentNote(ByVal eDocumentType As eReceiptSubLineDoctype, ByVal lDocumentID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE FROM [FMS_DebtorPaymentNote] "
            strSQL += " WHERE [DocumentType] = " & eDocumentType
            strSQL += " AND DocumentRefID = " & lDocumentID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause. It must therefore begin with its own
    ''' space and keyword, as in " WHERE [ID] = 42". The default empty condition selects all rows.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_DebtorPaymentNote(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [DocumentType] "
            strSQL += ", [DocumentRefID] "
            strSQL += ", [InvoiceID] "
            strSQL += ", [Notes] "
            strSQL += ", [PaidFlag] "
            strSQL += ", [LastUpdated] "
            strSQL += ", [LastUserID] "
            strSQL += " FROM [FMS_DebtorPaymentNote] "
            strSQL += sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Turns an ID into a WHERE clause and delegates to the string overload. For example, 42
    ''' becomes " WHERE [ID] = 42". If nothing matches, a blank record comes back rather than
    ''' Nothing.
    ''' </summary>
    Friend Shared Function GetFMS_DebtorPaymentNote(ByVal lFMS_DebtorPaymentNoteID As Int64, ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorPaymentNote
        Dim typReturn As New cls_FMS_DebtorPaymentNote
        Try
            typReturn = GetFMS_DebtorPaymentNote(" WHERE [ID] = " & lFMS_DebtorPaymentNoteID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function


    ''' <summary>
    ''' Only row 0 of the result is mapped, so when the clause matches several rows the rest are
    ''' ignored.
    ''' </summary>
    Friend Shared Function GetFMS_DebtorPaymentNote(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorPaymentNote
        Dim typReturn As New cls_FMS_DebtorPaymentNote
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_FMS_DebtorPaymentNote(typConnection, sSearchClause)
            typReturn = Populate_FMS_DebtorPaymentNote(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

End Class
