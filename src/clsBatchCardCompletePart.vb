' Moves rows of the FML_BatchCardCompletePart table between the database and
' cls_FML_BatchCardCompletePart objects through shared functions. The GetSQL_ functions build SQL
' text by string concatenation, and the other functions run that text through
' typConnection.dbcConnector. Reads flow from GetDataSet into the DataSet overload of
' Populate_FML_BatchCardCompletePart, then into the DataView overload, which copies one row into a
' new object. Every function catches its exceptions and reports them through
' typConnection.chlHandler.Err_Handler instead of throwing, so callers get a default result. That
' default is a fresh object, False, or a logging EXEC string. SaveCompleteParts writes the batch
' card and completion IDs onto each part before inserting it, so both parents must already carry
' their IDs.
Imports CentralHandlerLibrary

Public Class clsBatchCardCompletePart

    ''' <summary>
    ''' Copies row iRow of the view into a new object. If the view or its table is Nothing, it
    ''' reports the connector's last error. If iRow is past the end, it quietly returns the
    ''' untouched new object. For example, with Count = 3 and iRow = 3 the test 3 &gt; 3 fails and
    ''' no error is reported.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardCompletePart(dtvLines As DataView,
      typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_FML_BatchCardCompletePart

        Populate_FML_BatchCardCompletePart = New cls_FML_BatchCardCompletePart

        Try
            If Not dtvLines Is Nothing AndAlso
                Not dtvLines.Table Is Nothing AndAlso
                dtvLines.Count > iRow Then

                With dtvLines.Item(iRow)
                    ' These columns are assigned directly, with implicit conversion. A DBNull in
                    ' any of them throws, the Catch reports it, and the returned object keeps
                    ' whatever fields were set before the failing column.
                    Populate_FML_BatchCardCompletePart.ID = .Item("ID")
                    Populate_FML_BatchCardCompletePart.BatchCardID = .Item("BatchCardID")
                    Populate_FML_BatchCardCompletePart.BatchCompletionID = .Item("BatchCompletionID")
                    Populate_FML_BatchCardCompletePart.BatchCardPartsUsedID = .Item("BatchCardPartsUsedID")
                    Populate_FML_BatchCardCompletePart.ProductID = .Item("ProductID")
                    ' DBNull.ToString gives an empty string, so a null SerialBatch or MixName
                    ' becomes "" instead of failing.
                    Populate_FML_BatchCardCompletePart.SerialBatch = .Item("SerialBatch").ToString
                    Populate_FML_BatchCardCompletePart.GradeID = .Item("GradeID")
                    ' The dates are assigned only when the column is not null; otherwise the field
                    ' keeps the value the new object was created with.
                    If Not IsDBNull(.Item("UseByDate")) Then Populate_FML_BatchCardCompletePart.UseByDate = .Item("UseByDate")
                    If Not IsDBNull(.Item("MfgDate")) Then Populate_FML_BatchCardCompletePart.MfgDate = .Item("MfgDate")
                    Populate_FML_BatchCardCompletePart.Quantity = .Item("Quantity")
                    Populate_FML_BatchCardCompletePart.MixName = .Item("MixName").ToString
                    Populate_FML_BatchCardCompletePart.IssueNo = .Item("IssueNo")
                End With
            Else
                ' Only a missing view or table counts as an error here; a short view just yields
                ' the default object.
                If dtvLines Is Nothing OrElse
           dtvLines.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Checks the DataSet with DatasetIsEmpty. On Error it reports the connector's exception. On
    ''' False, meaning the set has data, it hands the first table to the DataView overload. Any
    ''' other result, such as True, falls through and returns the fresh default object.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardCompletePart(dtsDataset As DataSet,
      typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_FML_BatchCardCompletePart

        Populate_FML_BatchCardCompletePart = New cls_FML_BatchCardCompletePart

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    ' A new DataView is built on each call with no sort or filter, so iRow indexes
                    ' the first table's own row order.
                    Populate_FML_BatchCardCompletePart = Populate_FML_BatchCardCompletePart(New DataView(dtsDataset.Tables(0)), typConnection, iRow)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on the object's ID, runs it with ExecSQL, and returns that call's
    ''' result. A False result also reports the connector's last error.
    ''' </summary>
    Public Shared Function UpdateFML_BatchCardCompletePart(typFML_BatchCardCompletePart As cls_FML_BatchCardCompletePart,
       typConnection As clsConnectionVars) As Boolean

        UpdateFML_BatchCardCompletePart = False

        Try

            Dim strSQL As String = ""

            ' If the builder hit an exception, strSQL holds the EXEC LogCriticalError call, so
            ' ExecSQL runs that instead of an update.
            strSQL = GetSQL_Update_FML_BatchCardCompletePart(typFML_BatchCardCompletePart, typConnection)

            UpdateFML_BatchCardCompletePart = typConnection.dbcConnector.ExecSQL(strSQL)

            If UpdateFML_BatchCardCompletePart = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds and runs an INSERT for the object and returns ExecSQL's result, reporting the
    ''' connector's error on False. The ID column is not part of the INSERT, and nothing here reads
    ''' a new ID back into the object.
    ''' </summary>
    Public Shared Function InsertFML_BatchCardCompletePart(typFML_BatchCardCompletePart As cls_FML_BatchCardCompletePart, typConnection As clsConnectionVars) As Boolean
        InsertFML_BatchCardCompletePart = False

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_FML_BatchCardCompletePart(typFML_BatchCardCompletePart, typConnection)

            InsertFML_BatchCardCompletePart = typConnection.dbcConnector.ExecSQL(strSQL)

            If InsertFML_BatchCardCompletePart = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order. Numeric fields are
    ''' concatenated as their plain string form, while strings go through Str2SQL and dates through
    ''' Date2SQL to become SQL literals. For example, BatchCardID 12 contributes "  12" as the first
    ''' value. Adding a column means adding it at the same position in both lists.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardCompletePart(typFML_BatchCardCompletePart As cls_FML_BatchCardCompletePart, typConnection As clsConnectionVars) As String
        GetSQL_Insert_FML_BatchCardCompletePart = ""
        Try
            With typFML_BatchCardCompletePart
                GetSQL_Insert_FML_BatchCardCompletePart = " INSERT INTO [FML_BatchCardCompletePart] "
                GetSQL_Insert_FML_BatchCardCompletePart &= " ( "
                GetSQL_Insert_FML_BatchCardCompletePart &= "  [BatchCardID] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [BatchCompletionID] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [BatchCardPartsUsedID] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [ProductID] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [SerialBatch] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [GradeID] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [UseByDate] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [MfgDate] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [Quantity] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [MixName] "
                GetSQL_Insert_FML_BatchCardCompletePart &= ", [IssueNo] "
                GetSQL_Insert_FML_BatchCardCompletePart &= " ) "
                GetSQL_Insert_FML_BatchCardCompletePart &= " VALUES "
                GetSQL_Insert_FML_BatchCardCompletePart &= " ( "
                GetSQL_Insert_FML_BatchCardCompletePart &= "  " & .BatchCardID
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & .BatchCompletionID
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & .BatchCardPartsUsedID
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & .ProductID
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & .GradeID
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & .Quantity
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & typConnection.dbcConnector.Str2SQL(.MixName)
                GetSQL_Insert_FML_BatchCardCompletePart &= ", " & .IssueNo
                GetSQL_Insert_FML_BatchCardCompletePart &= " ) "
            End With

        Catch ex As Exception
            ' On failure the function returns a call to LogCriticalError naming this method rather
            ' than half-built INSERT text, so a caller that executes the result runs that call
            ' instead.
            GetSQL_Insert_FML_BatchCardCompletePart = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Sets every column except ID from the object and targets the row whose ID equals the object's
    ''' ID. Values are formatted the same way as in the INSERT builder, so the two column lists
    ''' should be changed together.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardCompletePart(typFML_BatchCardCompletePart As cls_FML_BatchCardCompletePart, typConnection As clsConnectionVars) As String
        GetSQL_Update_FML_BatchCardCompletePart = ""

        Try
            With typFML_BatchCardCompletePart
                GetSQL_Update_FML_BatchCardCompletePart = " UPDATE [FML_BatchCardCompletePart] "
                GetSQL_Update_FML_BatchCardCompletePart &= " SET "
                GetSQL_Update_FML_BatchCardCompletePart &= "  [BatchCardID] = " & .BatchCardID
                GetSQL_Update_FML_BatchCardCompletePart &= ", [BatchCompletionID] = " & .BatchCompletionID
                GetSQL_Update_FML_BatchCardCompletePart &= ", [BatchCardPartsUsedID] = " & .BatchCardPartsUsedID
                GetSQL_Update_FML_BatchCardCompletePart &= ", [ProductID] = " & .ProductID
                GetSQL_Update_FML_BatchCardCompletePart &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Update_FML_BatchCardCompletePart &= ", [GradeID] = " & .GradeID
                GetSQL_Update_FML_BatchCardCompletePart &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_FML_BatchCardCompletePart &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_FML_BatchCardCompletePart &= ", [Quantity] = " & .Quantity
                GetSQL_Update_FML_BatchCardCompletePart &= ", [MixName] = " & typConnection.dbcConnector.Str2SQL(.MixName)
                GetSQL_Update_FML_BatchCardCompletePart &= ", [IssueNo] = " & .IssueNo
                GetSQL_Update_FML_BatchCardCompletePart &= " WHERE "
                GetSQL_Update_FML_BatchCardCompletePart &= " [ID] "
                GetSQL_Update_FML_BatchCardCompletePart &= " = " & .ID
            End With

        Catch ex As Exception
            GetSQL_Update_FML_BatchCardCompletePart = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Only returns the DELETE text for the object's ID; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardCompletePart(typFML_BatchCardCompletePart As cls_FML_BatchCardCompletePart,
typConnection As clsConnectionVars) As String
        GetSQL_Delete_FML_BatchCardCompletePart = ""

        Try
            GetSQL_Delete_FML_BatchCardCompletePart = " DELETE [FML_BatchCardCompletePart] "
            GetSQL_Delete_FML_BatchCardCompletePart &= " WHERE "
            GetSQL_Delete_FML_BatchCardCompletePart &= " [ID] = " & typFML_BatchCardCompletePart.ID

        Catch ex As Exception
            GetSQL_Delete_FML_BatchCardCompletePart = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Returns the same part columns as the plain select, plus ActualQty from the completion row.
    ''' Because of the LEFT JOIN, parts with no matching completion still appear, with a null
    ''' ActualQty. sCondition is appended verbatim after a trailing space and must carry its own
    ''' WHERE or ORDER BY keyword. Since both tables have an ID column, conditions should qualify
    ''' columns with BCCP or BCC.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardCompletePartWithOutputs(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_FML_BatchCardCompletePartWithOutputs = ""
        Try

            GetSQL_FML_BatchCardCompletePartWithOutputs = " SELECT "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= "  BCCP.[ID] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[BatchCardID] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[BatchCompletionID] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[BatchCardPartsUsedID] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[ProductID] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[SerialBatch] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[GradeID] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[UseByDate] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[MfgDate] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[Quantity] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[MixName] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCCP.[IssueNo] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " ,BCC.[ActualQty] "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " FROM [FML_BatchCardCompletePart] BCCP "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= " LEFT JOIN [FML_BatchCardCompletion] BCC ON BCC.ID = BCCP.BatchCompletionID "
            GetSQL_FML_BatchCardCompletePartWithOutputs &= sCondition

        Catch ex As Exception
            GetSQL_FML_BatchCardCompletePartWithOutputs = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause and must include its own keyword, such as
    ''' " WHERE [ID] = 5". The selected column names match those Populate_FML_BatchCardCompletePart
    ''' reads, so its result can go straight into that function.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardCompletePart(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_FML_BatchCardCompletePart = ""
        Try

            GetSQL_FML_BatchCardCompletePart = " SELECT "
            GetSQL_FML_BatchCardCompletePart &= "  [ID] "
            GetSQL_FML_BatchCardCompletePart &= ", [BatchCardID] "
            GetSQL_FML_BatchCardCompletePart &= ", [BatchCompletionID] "
            GetSQL_FML_BatchCardCompletePart &= ", [BatchCardPartsUsedID] "
            GetSQL_FML_BatchCardCompletePart &= ", [ProductID] "
            GetSQL_FML_BatchCardCompletePart &= ", [SerialBatch] "
            GetSQL_FML_BatchCardCompletePart &= ", [GradeID] "
            GetSQL_FML_BatchCardCompletePart &= ", [UseByDate] "
            GetSQL_FML_BatchCardCompletePart &= ", [MfgDate] "
            GetSQL_FML_BatchCardCompletePart &= ", [Quantity] "
            GetSQL_FML_BatchCardCompletePart &= ", [MixName] "
            GetSQL_FML_BatchCardCompletePart &= ", [IssueNo] "
            GetSQL_FML_BatchCardCompletePart &= " FROM [FML_BatchCardCompletePart] "
            GetSQL_FML_BatchCardCompletePart &= sCondition

        Catch ex As Exception
            GetSQL_FML_BatchCardCompletePart = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Turns the ID into " WHERE [ID] = n" and delegates to the search-clause overload.
    ''' </summary>
    Public Shared Function GetFML_BatchCardCompletePart(lFML_BatchCardCompletePartID As Long, typConnection As clsConnectionVars) As cls_FML_BatchCardCompletePart
        GetFML_BatchCardCompletePart = New cls_FML_BatchCardCompletePart
        Try
            GetFML_BatchCardCompletePart = GetFML_BatchCardCompletePart(" WHERE [ID] = " & lFML_BatchCardCompletePartID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Runs the select and populates from row 0 only. If several rows match, the others are
    ''' ignored; if none match, the default object comes back.
    ''' </summary>
    Public Shared Function GetFML_BatchCardCompletePart(sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_BatchCardCompletePart
        GetFML_BatchCardCompletePart = New cls_FML_BatchCardCompletePart

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_FML_BatchCardCompletePart(typConnection, sSearchClause)

            GetFML_BatchCardCompletePart = Populate_FML_BatchCardCompletePart(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Inserts every part in typCompletion.CompletionParts, one ExecTransaction call per part, and
    ''' returns the last call's result.
    ''' </summary>
    Public Shared Function SaveCompleteParts(typBatchCard As cls_FML_BatchCard, typCompletion As cls_FML_BatchCardCompletion,
         typConnection As clsConnectionVars) As Boolean
        SaveCompleteParts = False

        Try
            Dim strSQL As String = ""

            ' An empty parts list counts as success without touching the database.
            If typCompletion.CompletionParts.Count = 0 Then Return True

            For iPt = 0 To typCompletion.CompletionParts.Count - 1

                ' The parent IDs are written onto the caller's own part objects, so they stay set
                ' after this call returns.
                typCompletion.CompletionParts(iPt).BatchCardID = typBatchCard.ID
                typCompletion.CompletionParts(iPt).BatchCompletionID = typCompletion.ID

                strSQL = GetSQL_Insert_FML_BatchCardCompletePart(typCompletion.CompletionParts(iPt), typConnection)

                SaveCompleteParts = typConnection.dbcConnector.ExecTransaction(strSQL)

                ' Stops at the first failed insert. For example, with three parts and a failure on
                ' the second, the first stays inserted, the third is never tried, and the result
                ' is False. Nothing in this loop reverses earlier inserts, and unlike
                ' InsertFML_BatchCardCompletePart it does not call Err_Handler on failure.
                If SaveCompleteParts = False Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Loads every part whose BatchCompletionID matches and returns one object per row. On a
    ''' connector error it reports the error and returns an empty list. An empty result set also
    ''' gives an empty list, because the loop runs zero times.
    ''' </summary>
    Public Shared Function GetCompletionParts(lBatchCompletionID As Long, typConnection As clsConnectionVars) As List(Of cls_FML_BatchCardCompletePart)
        GetCompletionParts = New List(Of cls_FML_BatchCardCompletePart)

        Try
            Dim strSQL As String = ""

            ' No leading space is needed before WHERE, because the built select already ends with
            ' a space after the table name.
            strSQL = GetSQL_FML_BatchCardCompletePart(typConnection, "WHERE BatchCompletionID = " & lBatchCompletionID)

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim typCompletePart As cls_FML_BatchCardCompletePart

            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            Else
                For i = 0 To dtsData.Tables(0).Rows.Count - 1
                    ' Passing the whole DataSet with index i means each row re-runs DatasetIsEmpty
                    ' and builds a new DataView. For example, four rows give i = 0 to 3 and four
                    ' separate calls.
                    typCompletePart = Populate_FML_BatchCardCompletePart(dtsData, typConnection, i)
                    GetCompletionParts.Add(typCompletePart)
                Next
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
