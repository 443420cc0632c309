' Moves ConsignmentInvoiceDocument table rows to and from cls_ConsignmentInvoiceDocument, a plain
' field holder. A read by ID builds a WHERE clause and calls the clause overload. That overload
' gets a SELECT from GetSQL_ConsignmentInvoiceDocument, fetches a DataSet through dbcConnector,
' and hands it to Populate_ConsignmentInvoiceDocument to fill a new object. Inserts and updates
' build their statement text with the GetSQL_ functions and pass it to ExecSQL. Every method is
' Shared and takes a clsConnectionVars, which supplies the connector and the error handler.
' Failures go to chlHandler.Err_Handler and are not rethrown, so callers get a default object,
' False, or a LogCriticalError statement.
Imports DBConnector

Public Class clsConsignmentInvoiceDocument
    '***********************************************************************
    ' Populate the ConsignmentInvoiceDocument Data Class
    '***********************************************************************
    Public Shared Function Populate_ConsignmentInvoiceDocument(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ConsignmentInvoiceDocument
        ' Created before the Try, so a blank object (ID 0, empty strings) is returned when no row
        ' is read or the copy fails.
        Dim typConsignmentInvoiceDocument As New cls_ConsignmentInvoiceDocument

        Try
            Dim eDatasetEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eDatasetEmpty <> TrueFalseErrorType.Error Then
                ' Only a False result reads a row; a True result returns the blank object without
                ' reporting anything.
                If eDatasetEmpty = TrueFalseErrorType.[False] Then
                    ' lRow defaults to 0, so callers in this file always read the first row. An
                    ' lRow past the last row throws before any field is set. A missing column
                    ' throws partway and leaves the fields before it already set.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' ID and ConsignmentID are converted implicitly from the raw Item to Long,
                        ' so a DBNull there throws and is caught below. The text columns use
                        ' ToString, which turns DBNull into an empty string.
                        typConsignmentInvoiceDocument.ID = .Item("ID")
                        typConsignmentInvoiceDocument.Reference = .Item("Reference").ToString
                        typConsignmentInvoiceDocument.Filename = .Item("Filename").ToString
                        typConsignmentInvoiceDocument.ConsignmentID = .Item("ConsignmentID")
                        typConsignmentInvoiceDocument.FolderName = .Item("FolderName").ToString
                    End With
                End If
            Else
                ' Reached only when DatasetIsEmpty returns Error; the connector's own stored
                ' exception is reported, not a new one.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typConsignmentInvoiceDocument
    End Function

    '***********************************************************************
    ' END Populate the ConsignmentInvoiceDocument Data Class
    '***********************************************************************

    '***********************************************************************
    ' ConsignmentInvoiceDocument Updates
    '***********************************************************************
    Public Shared Function UpdateConsignmentInvoiceDocument(ByVal typConsignmentInvoiceDocument As cls_ConsignmentInvoiceDocument, ByVal typConnection As clsConnectionVars) As Boolean
        ' The function name serves as the return variable. It is set to False first, so the
        ' exception path below returns False.
        UpdateConsignmentInvoiceDocument = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_ConsignmentInvoiceDocument(typConsignmentInvoiceDocument, typConnection)
            ' If the SQL builder failed, sSQL holds the EXEC LogCriticalError statement, and that
            ' statement is what gets executed and judged here.
            UpdateConsignmentInvoiceDocument = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not UpdateConsignmentInvoiceDocument Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertConsignmentInvoiceDocument(ByVal typConsignmentInvoiceDocument As cls_ConsignmentInvoiceDocument, ByVal typConnection As clsConnectionVars) As Boolean
        InsertConsignmentInvoiceDocument = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_ConsignmentInvoiceDocument(typConsignmentInvoiceDocument, typConnection)
            ' The Boolean from ExecSQL is returned unchanged; on False the connector's stored
            ' exception is passed to the handler first.
            InsertConsignmentInvoiceDocument = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not InsertConsignmentInvoiceDocument Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '***********************************************************************
    ' ConsignmentInvoiceDocument Update SQL GETs
    '***********************************************************************
    Public Shared Function GetSQL_Insert_ConsignmentInvoiceDocument(ByVal typConsignmentInvoiceDocument As cls_ConsignmentInvoiceDocument, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typConsignmentInvoiceDocument

                ' ID is not in the column list, so the insert never sets it. The VALUES items
                ' below must stay in the same order: Reference, Filename, ConsignmentID,
                ' FolderName.
                sSQL = " INSERT INTO [ConsignmentInvoiceDocument] "
                sSQL += " ( "
                sSQL += "  [Reference] "
                sSQL += ", [Filename] "
                sSQL += ", [ConsignmentID] "
                sSQL += ", [FolderName] "
                sSQL += " ) "

                sSQL += " VALUES "
                sSQL += " ( "

                ' The text fields go through Str2SQL, while ConsignmentID is appended as a bare
                ' number; for example, ConsignmentID 42 adds ", 42".
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Filename)
                sSQL += ", " & .ConsignmentID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FolderName)
                sSQL += " ) "

            End With
        Catch ex As Exception
            ' On failure this method returns a call to LogCriticalError naming this method, e.g.
            ' EXEC LogCriticalError 'GetSQL_Insert_ConsignmentInvoiceDocument'. A caller that
            ' executes it runs that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Update_ConsignmentInvoiceDocument(ByVal typConsignmentInvoiceDocument As cls_ConsignmentInvoiceDocument, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typConsignmentInvoiceDocument

                sSQL = " UPDATE [ConsignmentInvoiceDocument] "
                sSQL += " SET "
                sSQL += "  [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL += ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
                ' As in the insert, ConsignmentID is written unquoted.
                sSQL += ", [ConsignmentID] = " & .ConsignmentID
                sSQL += ", [FolderName] = " & typConnection.dbcConnector.Str2SQL(.FolderName)

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The row is matched on the object's ID alone. An unpopulated object has ID 0 and
                ' produces WHERE [ID] = 0.
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Delete_ConsignmentInvoiceDocument(ByVal typConsignmentInvoiceDocument As cls_ConsignmentInvoiceDocument, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' Only builds the statement; no method in this file executes it. The text for ID 5
            ' ends with [ID] = 5.
            sSQL = " DELETE [ConsignmentInvoiceDocument] "

            sSQL += " WHERE "
            sSQL += " [ID] = " & typConsignmentInvoiceDocument.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '***********************************************************************
    ' END ConsignmentInvoiceDocument Update SQL
    '***********************************************************************

    '***********************************************************************
    ' ConsignmentInvoiceDocument Load SQL GETs
    '***********************************************************************
    Public Shared Function GetSQL_ConsignmentInvoiceDocument(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Reference] "
            sSQL += ", [Filename] "
            sSQL += ", [ConsignmentID] "
            sSQL += ", [FolderName] "

            sSQL += " FROM [ConsignmentInvoiceDocument] "

            ' sCondition is appended verbatim after the FROM clause, so it must start with a space
            ' and a clause such as WHERE or ORDER BY. An empty string selects every row, of which
            ' Populate keeps only the first.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Long overload: it turns the ID into a clause, e.g. 17 becomes " WHERE [ID] = 17", and
    ''' delegates to the string overload.
    ''' </summary>
    Public Shared Function GetConsignmentInvoiceDocument(ByVal lConsignmentInvoiceDocumentID As Long, ByVal typConnection As clsConnectionVars) As cls_ConsignmentInvoiceDocument
        'Return a ConsignmentInvoiceDocument Data Class
        Dim typConsignmentInvoiceDocument As New cls_ConsignmentInvoiceDocument

        Try
            'Return the object
            typConsignmentInvoiceDocument = GetConsignmentInvoiceDocument(" WHERE [ID] = " & lConsignmentInvoiceDocumentID, typConnection)

        Catch ex As Exception
            ' The string overload catches its own errors and returns a blank object instead, so
            ' this handler sees only exceptions thrown outside that call.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typConsignmentInvoiceDocument

    End Function

    ''' <summary>
    ''' String overload: sSearchClause is passed on unchanged to GetSQL_ConsignmentInvoiceDocument
    ''' and takes the place of sCondition there.
    ''' </summary>
    Public Shared Function GetConsignmentInvoiceDocument(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ConsignmentInvoiceDocument
        'Return a ConsignmentInvoiceDocument Data Class

        Dim typConsignmentInvoiceDocument As New cls_ConsignmentInvoiceDocument

        Try
            'SQL String
            Dim sSQL As String = ""
            'Build SQL String
            sSQL = GetSQL_ConsignmentInvoiceDocument(sSearchClause, typConnection)
            'Get the dataset
            typConsignmentInvoiceDocument = Populate_ConsignmentInvoiceDocument(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typConsignmentInvoiceDocument

    End Function

End Class


''' <summary>
''' Holds one row's values with no logic. Text fields start as empty strings and numeric fields as
''' 0, which is what callers see when nothing was loaded.
''' </summary>
Public Class cls_ConsignmentInvoiceDocument
    Public ID As Long            'The unique ID number of the ConsignmentInvoiceDocument Record
    Public Reference As String = ""       'The ConsignmentInvoiceDocument Reference
    Public Filename As String = ""        'The ConsignmentInvoiceDocument Filename
    Public ConsignmentID As Long       'The ConsignmentInvoiceDocument ConsignmentID
    Public FolderName As String = ""  'The ConsignmentInvoiceDocument Folder Name
End Class
