''' <summary>
''' Reads and writes the rows that link a stock reorder to its documents. The GetSQL_ builders
''' return SQL text, `dbcConnector.GetDataSet` runs the SELECT, and
''' Populate_StockReOrderDocumentsList turns the first table into cls_StockReOrderDocuments objects.
''' SaveStockReOrderDocuments replaces a reorder's whole document set: it deletes every row for the
''' reorder, then inserts one row per entry in `MultipleDocuments`. Errors go to
''' `chlHandler.Err_Handler` and are not rethrown. A builder that fails returns an `EXEC
''' LogCriticalError` statement naming itself, so callers still receive runnable SQL.
''' </summary>
Public Class clsStockReOrderDocuments

    ''' <summary>
    ''' Maps each row of the first table to an object. DatasetIsEmpty has three outcomes. Error
    ''' reports the connector's stored exception and returns an empty list. False maps the rows. The
    ''' remaining outcome is not handled, so the list stays empty. If a row fails part way, the list
    ''' keeps the rows mapped before it.
    ''' </summary>
    Public Shared Function Populate_StockReOrderDocumentsList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_StockReOrderDocuments)
        Dim lstStockReOrderDocuments As New List(Of cls_StockReOrderDocuments)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    For Each rwRow As DataRow In dtsDataset.Tables(0).Rows
                        With rwRow
                            Dim typStockReOrderDocuments As New cls_StockReOrderDocuments
                            typStockReOrderDocuments.ID = .Item("ID")
                            typStockReOrderDocuments.StockReOrderID = .Item("StockReOrderID")
                            typStockReOrderDocuments.DocumentID = .Item("DocumentID")
                            typStockReOrderDocuments.DocumentTypeID = .Item("DocumentTypeID")

                            ' Only the joined query in GetSQL_StockReOrderDocuments yields this
                            ' column, so the check lets datasets from other queries map too;
                            ' `_DocumentTypeTable` is then left unset.
                            If rwRow.Table.Columns.Contains("DocumentTypeTable") Then typStockReOrderDocuments._DocumentTypeTable = rwRow("DocumentTypeTable")

                            lstStockReOrderDocuments.Add(typStockReOrderDocuments)
                        End With
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstStockReOrderDocuments
    End Function

    ''' <summary>
    ''' Replace-all save. For example, reorder ID 7 with two documents runs `DELETE ... WHERE
    ''' StockReOrderID = 7` and then two INSERTs. This method neither begins nor commits a
    ''' transaction; it only issues ExecTransaction calls. It returns False as soon as any statement
    ''' fails.
    ''' </summary>
    Public Shared Function SaveStockReOrderDocuments(typStockReOrder As cls_StockReOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSavedOK As Boolean = False
        Try
            Dim strSQL As String = "DELETE FROM StockReOrderDocuments WHERE StockReOrderID = " & typStockReOrder.ID
            bSavedOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' When the delete fails, no inserts are tried and False is returned.
            If bSavedOK Then
                For Each iItem As cls_StockReOrderDocuments In typStockReOrder.MultipleDocuments
                    ' Writes the parent ID into each child object before its INSERT is built, so
                    ' rows are tied to this reorder even if the child came in without one. This
                    ' changes the objects held in `MultipleDocuments`.
                    iItem.StockReOrderID = typStockReOrder.ID
                    strSQL = GetSQL_Insert_StockReOrderDocuments(iItem, typConnection)
                    bSavedOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    ' Stops at the first failed insert. The delete and the inserts that already
                    ' ran are not undone here.
                    If bSavedOK = False Then Exit For
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSavedOK
    End Function
    ''' <summary>
    ''' Leaves out [ID], so the database assigns it. Values are joined into the text as numbers by
    ''' VB's string conversion.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockReOrderDocuments(ByVal typStockReOrderDocuments As cls_StockReOrderDocuments, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStockReOrderDocuments
                sSQL = " INSERT INTO [StockReOrderDocuments] "
                sSQL &= " ( "
                sSQL &= "  [StockReOrderID] "
                sSQL &= ", [DocumentID] "
                sSQL &= ", [DocumentTypeID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .StockReOrderID
                sSQL &= ", " & .DocumentID
                sSQL &= ", " & .DocumentTypeID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all three columns of the single row matched by [ID].
    ''' </summary>
    Public Shared Function GetSQL_Update_StockReOrderDocuments(ByVal typStockReOrderDocuments As cls_StockReOrderDocuments, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStockReOrderDocuments
                sSQL = " UPDATE [StockReOrderDocuments] "
                sSQL &= " SET "
                sSQL &= " [StockReOrderID] = " & .StockReOrderID
                sSQL &= ", [DocumentID] = " & .DocumentID
                sSQL &= ", [DocumentTypeID] = " & .DocumentTypeID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_StockReOrderDocuments(ByVal typStockReOrderDocuments As cls_StockReOrderDocuments, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Try
            sSQL = " DELETE [StockReOrderDocuments] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typStockReOrderDocuments.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the joined SELECT in a derived table that reuses the name StockReOrderDocuments. A
    ''' caller's condition can then refer to [ID] or [DocumentTypeTable] without table prefixes. The
    ''' condition is appended as it stands, so it must carry its own keyword, as in " WHERE [ID] =
    ''' 5".
    ''' </summary>
    Public Shared Function GetSQL_StockReOrderDocuments(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String
        Try
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [StockReOrderDocuments].[ID] "
            sSQL &= ", [StockReOrderDocuments].[StockReOrderID] "
            sSQL &= ", [StockReOrderDocuments].[DocumentID] "
            sSQL &= ", [StockReOrderDocuments].[DocumentTypeID] "
            sSQL &= ", P_DocumentType.Code AS [DocumentTypeTable]"
            sSQL &= " FROM [StockReOrderDocuments] "

            ' A LEFT JOIN keeps document rows whose DocumentTypeID matches no Param row; their
            ' DocumentTypeTable is NULL.
            sSQL &= " LEFT JOIN Param AS P_DocumentType ON P_DocumentType.ID = [StockReOrderDocuments].[DocumentTypeID] "
            sSQL &= ") AS StockReOrderDocuments "

            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause for the string overload. When no row matches, the result is
    ''' a new default object.
    ''' </summary>
    Public Shared Function GetStockReOrderDocuments(ByVal lStockReOrderDocumentsID As Long, ByVal typConnection As clsConnectionVars) As cls_StockReOrderDocuments
        Dim typStockReOrderDocuments As New cls_StockReOrderDocuments
        Try
            typStockReOrderDocuments = GetStockReOrderDocuments(" WHERE [ID] = " & lStockReOrderDocumentsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockReOrderDocuments
    End Function

    ''' <summary>
    ''' Returns only the first matching row and ignores any others. With no match it returns a new
    ''' default object. After an exception, control reaches End Function, so the caller gets
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetStockReOrderDocuments(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_StockReOrderDocuments
        Try
            Dim sSQL As String = GetSQL_StockReOrderDocuments(typConnection, sSearchClause)
            Dim lstStockReOrderDocuments As List(Of cls_StockReOrderDocuments) = Populate_StockReOrderDocumentsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstStockReOrderDocuments.Count > 0 Then
                Return lstStockReOrderDocuments(0)
            Else
                Return New cls_StockReOrderDocuments
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching row. The list is empty when nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function GetStockReOrderDocumentsList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_StockReOrderDocuments)
        Dim lstStockReOrderDocuments As New List(Of cls_StockReOrderDocuments)
        Try
            Dim sSQL As String = GetSQL_StockReOrderDocuments(typConnection, sSearchClause)
            lstStockReOrderDocuments = Populate_StockReOrderDocumentsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstStockReOrderDocuments
    End Function

End Class
