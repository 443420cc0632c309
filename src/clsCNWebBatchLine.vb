''' <summary>
''' Maps rows of the TMS_CNWebBatchLine table to cls_TMS_CNWebBatchLine objects and back by building
''' plain SQL text. The GetSQL_ functions build INSERT, UPDATE, DELETE and SELECT statements. The
''' Insert and Update wrappers run them through typConnection.dbcConnector.ExecSQL. The
''' GetWebBatchLines and GetTMS_CNWebBatchLine overloads run a SELECT through GetDataSet and turn
''' each row into an object with Populate_TMS_CNWebBatchLine; the Long-argument overloads only build
''' a WHERE clause and call the String overloads. Every method catches exceptions, passes them to
''' typConnection.chlHandler.Err_Handler, and then returns its default: False, the error SQL, a
''' blank object or the list built so far.
''' </summary>
Public Class clsCNWebBatchLine
    ''' <summary>
    ''' Reads row lRow of the first table, and lRow defaults to 0, so single-record lookups take the
    ''' first row. If no row was read, the result is a new object whose ID, TMS_CNWebBatchID and
    ''' ConsignmentID are all 0.
    ''' </summary>
    Public Shared Function Populate_TMS_CNWebBatchLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_CNWebBatchLine
        Dim typCNWebBatchLine As New cls_TMS_CNWebBatchLine
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' An empty dataset leaves the blank object unchanged, so callers see ID = 0.
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    Dim drwRow As DataRow
                    ' An lRow past the last row throws here, before any field is set; the catch
                    ' reports it and the blank object is still returned.
                    drwRow = dtsDataset.Tables(0).Rows(lRow)
                    ' Item returns Object and is converted implicitly to Long, in column order. A
                    ' value that cannot convert, such as DBNull, throws at that column and leaves
                    ' the fields after it at 0.
                    typCNWebBatchLine.ID = drwRow.Item("ID")
                    typCNWebBatchLine.TMS_CNWebBatchID = drwRow.Item("TMS_CNWebBatchID")
                    typCNWebBatchLine.ConsignmentID = drwRow.Item("ConsignmentID")

                Case DBConnector.TrueFalseErrorType.Error
                    ' DatasetIsEmpty signalled an error, so the exception kept by the connector is
                    ' reported instead of a caught one.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typCNWebBatchLine
    End Function

    ''' <summary>
    ''' Returns exactly what ExecSQL returns. If building the SQL failed, the string is the
    ''' LogCriticalError call, and that is what gets executed here.
    ''' </summary>
    Public Shared Function UpdateTMS_CNWebBatchLine(ByVal typTMS_CNWebBatchLine As cls_TMS_CNWebBatchLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_CNWebBatchLine(typTMS_CNWebBatchLine, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' ID is not in the column list, so the object's ID is neither written nor updated after the
    ''' insert.
    ''' </summary>
    Public Shared Function InsertTMS_CNWebBatchLine(ByVal typTMS_CNWebBatchLine As cls_TMS_CNWebBatchLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_CNWebBatchLine(typTMS_CNWebBatchLine, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' The Long values are concatenated unquoted. For example, TMS_CNWebBatchID 12 and
    ''' ConsignmentID 345 give INSERT INTO [TMS_CNWebBatchLine] ( [TMS_CNWebBatchID],
    ''' [ConsignmentID] ) VALUES ( 12, 345 ), with extra spaces.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNWebBatchLine(ByVal typTMS_CNWebBatchLine As cls_TMS_CNWebBatchLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_CNWebBatchLine
                sSQL = " INSERT INTO [TMS_CNWebBatchLine] "

                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [TMS_CNWebBatchID] "
                sSQL = sSQL & ", [ConsignmentID] "
                sSQL = sSQL & " ) "

                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  " & .TMS_CNWebBatchID
                sSQL = sSQL & ", " & .ConsignmentID
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError with this method's name,
            ' so a caller that runs the result runs that call instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites both non-key columns of the row matched by ID. For example, ID 7, batch 12 and
    ''' consignment 345 give UPDATE [TMS_CNWebBatchLine] SET [TMS_CNWebBatchID] = 12,
    ''' [ConsignmentID] = 345 WHERE [ID] = 7. An object still holding ID 0 targets [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNWebBatchLine(ByVal typTMS_CNWebBatchLine As cls_TMS_CNWebBatchLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_CNWebBatchLine
                sSQL = " UPDATE [TMS_CNWebBatchLine] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [TMS_CNWebBatchID] = " & .TMS_CNWebBatchID
                sSQL = sSQL & ", [ConsignmentID] = " & .ConsignmentID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = " & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only the ID is used. None of the methods shown here runs this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNWebBatchLine(ByVal typTMS_CNWebBatchLine As cls_TMS_CNWebBatchLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_CNWebBatchLine] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_CNWebBatchLine.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the table name, so it must start with a space and a
    ''' clause such as " WHERE ..." or " ORDER BY ...". An empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNWebBatchLine(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [TMS_CNWebBatchID] "
            sSQL = sSQL & ", [ConsignmentID] "

            sSQL = sSQL & " FROM [TMS_CNWebBatchLine] "

            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetWebBatchLines(ByVal lTMS_CNWebBatchID As Long, ByVal typConnection As clsConnectionVars) As List(Of DBStructure.cls_TMS_CNWebBatchLine)
        Dim typCNWebBatchLineList As New List(Of DBStructure.cls_TMS_CNWebBatchLine)
        Try
            ' Lines up with the other overload because the concatenation yields a String. For
            ' example, batch 12 becomes " WHERE [TMS_CNWebBatchID] = 12".
            typCNWebBatchLineList = GetWebBatchLines(" WHERE [TMS_CNWebBatchID] = " & lTMS_CNWebBatchID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typCNWebBatchLineList
    End Function

    ''' <summary>
    ''' Populate_TMS_CNWebBatchLine is called once per row index and catches its own errors, so a
    ''' bad row is added as a blank object rather than ending the loop.
    ''' </summary>
    Public Shared Function GetWebBatchLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of DBStructure.cls_TMS_CNWebBatchLine)
        Dim typTMSCNWebBatchLineList As New List(Of cls_TMS_CNWebBatchLine)
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            sSQL = GetSQL_TMS_CNWebBatchLine(sSearchClause, typConnection)
            ' If GetDataSet returns Nothing or a set with no tables, the Tables(0) access throws,
            ' and the empty list is returned after the error is reported.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                Dim typTMSCNWebBatchLine As New cls_TMS_CNWebBatchLine
                ' The object created on the line above is discarded and replaced by the populated
                ' one.
                typTMSCNWebBatchLine = Populate_TMS_CNWebBatchLine(dtsDataset, typConnection, i)
                typTMSCNWebBatchLineList.Add(typTMSCNWebBatchLine)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMSCNWebBatchLineList
    End Function

    Public Shared Function GetTMS_CNWebBatchLine(ByVal lTMS_CNWebBatchLineID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNWebBatchLine
        Dim typTMS_CNWebBatchLine As New cls_TMS_CNWebBatchLine
        Try
            ' A missing ID yields the blank object with ID 0, not Nothing.
            typTMS_CNWebBatchLine = GetTMS_CNWebBatchLine(" WHERE [ID] = " & lTMS_CNWebBatchLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typTMS_CNWebBatchLine
    End Function

    Public Shared Function GetTMS_CNWebBatchLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNWebBatchLine
        Dim typTMS_CNWebBatchLine As New cls_TMS_CNWebBatchLine
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            sSQL = GetSQL_TMS_CNWebBatchLine(sSearchClause, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only the first row is used. Any other rows matched by sSearchClause are ignored.
            typTMS_CNWebBatchLine = Populate_TMS_CNWebBatchLine(dtsDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_CNWebBatchLine
    End Function

End Class
