''' <summary>
''' Moves package detail import records between a cls_WMS_PackageDetailImport object and the
''' [WMS_PackageDetailImport] table by building SQL text and running it through the connection's
''' dbcConnector. The GetSQL_ builders return statement strings, which the Update and Insert methods
''' execute. GetWMS_PackageDetailImport runs the SELECT builder and hands the resulting DataSet to
''' Populate_WMS_PackageDetailImport, which maps one row back onto an object. Each method catches
''' its own exceptions and passes them to chlHandler.Err_Handler. FindImportedRecord and
''' UndoImportedRecord tie these rows to a batch card: the first looks up the matching row, and the
''' second resets its ImportStatus when the card is a reversal.
''' </summary>
Public Class clsPackageDetailImport

    ''' <summary>
    ''' Maps row lRow of the first table in dtsDataset onto a new object, reading columns by name so
    ''' their order in the query does not matter. When the dataset is empty nothing is copied and
    ''' the object is returned as constructed. FindImportedRecord then tests ID = 0 on the result to
    ''' decide that nothing was found.
    ''' </summary>
    Public Shared Function Populate_WMS_PackageDetailImport(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_PackageDetailImport
        Dim typWMS_PackageDetailImport As New cls_WMS_PackageDetailImport
        Try
            ' DatasetIsEmpty returns a three-way value. True (empty) has no case and copies
            ' nothing, only False copies the fields, and Error reports the connector's stored
            ' exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typWMS_PackageDetailImport.ID = .Item("ID")
                        typWMS_PackageDetailImport.FinishedGoodID = .Item("FinishedGoodID")
                        typWMS_PackageDetailImport.LineID = .Item("LineID")
                        ' String columns go through ToString, so a DBNull becomes an empty string
                        ' instead of raising. The SQL builders later reject an empty SSCC,
                        ' ProductCode or SerialBatch.
                        typWMS_PackageDetailImport.SSCC = .Item("SSCC").ToString
                        typWMS_PackageDetailImport.ProductCode = .Item("ProductCode").ToString
                        ' Dates are assigned only when not DBNull, so a null column leaves the
                        ' object's own value in place. The numeric columns have no such guard: a
                        ' DBNull there raises an InvalidCastException, which is caught below.
                        If Not IsDBNull(.Item("ManufacturingDate")) Then typWMS_PackageDetailImport.ManufacturingDate = .Item("ManufacturingDate")
                        If Not IsDBNull(.Item("UseByDate")) Then typWMS_PackageDetailImport.UseByDate = .Item("UseByDate")
                        typWMS_PackageDetailImport.SerialBatch = .Item("SerialBatch").ToString
                        typWMS_PackageDetailImport.Quantity = .Item("Quantity")
                        typWMS_PackageDetailImport.UOMID = .Item("UOMID")
                        If Not IsDBNull(.Item("DateTimePrinted")) Then typWMS_PackageDetailImport.DateTimePrinted = .Item("DateTimePrinted")
                        typWMS_PackageDetailImport.DocumentID = .Item("DocumentID")
                        typWMS_PackageDetailImport.DocumentType = .Item("DocumentType")
                        typWMS_PackageDetailImport.ImportStatus = .Item("ImportStatus")
                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch excError As Exception
            ' An lRow past the last row also ends up here. In every such case the partly filled
            ' object is still returned, holding only the fields set before the failing column.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PackageDetailImport
    End Function

    ''' <summary>
    ''' Executes the UPDATE built by GetSQL_Update_WMS_PackageDetailImport and returns ExecSQL's
    ''' result. If validation fails there, the empty string it returns is still passed to ExecSQL,
    ''' so the outcome depends on how the connector treats empty SQL.
    ''' </summary>
    Public Shared Function UpdateWMS_PackageDetailImport(ByVal typWMS_PackageDetailImport As cls_WMS_PackageDetailImport, ByVal typConnection As clsConnectionVars) As Boolean
        ' The result starts False, so any exception caught below makes the call report failure.
        UpdateWMS_PackageDetailImport = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_WMS_PackageDetailImport(typWMS_PackageDetailImport, typConnection)
            UpdateWMS_PackageDetailImport = typConnection.dbcConnector.ExecSQL(sSQL)
            ' ExecSQL signals failure by returning False, and the details for the error report
            ' come from GetErrorException.
            If Not UpdateWMS_PackageDetailImport Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same pattern as the update, but with the INSERT builder. It returns True only when
    ''' ExecSQL does.
    ''' </summary>
    Public Shared Function InsertWMS_PackageDetailImport(ByVal typWMS_PackageDetailImport As cls_WMS_PackageDetailImport, ByVal typConnection As clsConnectionVars) As Boolean
        InsertWMS_PackageDetailImport = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_PackageDetailImport(typWMS_PackageDetailImport, typConnection)
            InsertWMS_PackageDetailImport = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertWMS_PackageDetailImport Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT for every column except ID, so the ID on the object is ignored. SSCC,
    ''' ProductCode and SerialBatch are checked in that order. At the first empty one it reports
    ''' that field and returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PackageDetailImport(ByVal typWMS_PackageDetailImport As cls_WMS_PackageDetailImport, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_PackageDetailImport
                If .SSCC = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[SSCC] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .ProductCode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ProductCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .SerialBatch = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[SerialBatch] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' This column list and the VALUES list below must stay in the same order, so
                ' adding a column means editing both.
                sSQL = " INSERT INTO [WMS_PackageDetailImport] "
                sSQL &= " ( "
                sSQL &= "  [FinishedGoodID] "
                sSQL &= ", [LineID] "
                sSQL &= ", [SSCC] "
                sSQL &= ", [ProductCode] "
                sSQL &= ", [ManufacturingDate] "
                sSQL &= ", [UseByDate] "
                sSQL &= ", [SerialBatch] "
                sSQL &= ", [Quantity] "
                sSQL &= ", [UOMID] "
                sSQL &= ", [DateTimePrinted] "
                sSQL &= ", [DocumentID] "
                sSQL &= ", [DocumentType] "
                sSQL &= ", [ImportStatus] "

                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "

                ' Numeric fields are concatenated with VB's default conversion, while strings and
                ' dates go through Str2SQL and Date2SQL. For example, FinishedGoodID 5 and LineID
                ' 2 produce "  5, 2, " before the quoted SSCC.
                sSQL &= "  " & .FinishedGoodID
                sSQL &= ", " & .LineID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SSCC)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ManufacturingDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL &= ", " & .Quantity
                sSQL &= ", " & .UOMID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateTimePrinted)
                sSQL &= ", " & .DocumentID
                sSQL &= ", " & .DocumentType
                sSQL &= ", " & .ImportStatus
                sSQL &= " ) "
            End With
        Catch excError As Exception
            ' On an exception the builder returns a call to LogCriticalError naming this method
            ' instead of a half-built INSERT. A caller that executes the result therefore runs
            ' that procedure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Applies the same three-field validation as the insert, then sets every column except ID. It
    ''' targets the row whose ID equals the object's ID. For example, ID 42 ends the statement with
    ''' " WHERE  [ID]  = 42". An ID that matches no row makes the UPDATE change nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PackageDetailImport(ByVal typWMS_PackageDetailImport As cls_WMS_PackageDetailImport, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_PackageDetailImport
                If .SSCC = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[SSCC] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .ProductCode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ProductCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .SerialBatch = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[SerialBatch] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [WMS_PackageDetailImport] "
                sSQL &= " SET "
                sSQL &= "  [FinishedGoodID] = " & .FinishedGoodID
                sSQL &= ", [LineID] = " & .LineID
                sSQL &= ", [SSCC] = " & typConnection.dbcConnector.Str2SQL(.SSCC)
                sSQL &= ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                sSQL &= ", [ManufacturingDate] = " & typConnection.dbcConnector.Date2SQL(.ManufacturingDate)
                sSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL &= ", [Quantity] = " & .Quantity
                sSQL &= ", [UOMID] = " & .UOMID
                sSQL &= ", [DateTimePrinted] = " & typConnection.dbcConnector.Date2SQL(.DateTimePrinted)
                sSQL &= ", [DocumentID] = " & .DocumentID
                sSQL &= ", [DocumentType] = " & .DocumentType
                sSQL &= ", [ImportStatus] = " & .ImportStatus

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds, but does not run, a DELETE keyed on the object's ID alone, with no field validation.
    ''' For example, ID 7 gives " DELETE [WMS_PackageDetailImport]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PackageDetailImport(ByVal typWMS_PackageDetailImport As cls_WMS_PackageDetailImport, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_WMS_PackageDetailImport = ""
        Try
            GetSQL_Delete_WMS_PackageDetailImport = " DELETE [WMS_PackageDetailImport] "
            GetSQL_Delete_WMS_PackageDetailImport &= " WHERE "
            GetSQL_Delete_WMS_PackageDetailImport &= " [ID] = " & typWMS_PackageDetailImport.ID

        Catch excError As Exception
            GetSQL_Delete_WMS_PackageDetailImport = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a SELECT of all columns with sCondition appended verbatim after FROM. A condition
    ''' must therefore bring its own leading space and WHERE keyword, as " WHERE [ID] = 3" does. The
    ''' default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PackageDetailImport(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_PackageDetailImport = ""
        Try
            GetSQL_WMS_PackageDetailImport = " SELECT "
            GetSQL_WMS_PackageDetailImport &= "  [ID] "
            GetSQL_WMS_PackageDetailImport &= ", [FinishedGoodID] "
            GetSQL_WMS_PackageDetailImport &= ", [LineID] "
            GetSQL_WMS_PackageDetailImport &= ", [SSCC] "
            GetSQL_WMS_PackageDetailImport &= ", [ProductCode] "
            GetSQL_WMS_PackageDetailImport &= ", [ManufacturingDate] "
            GetSQL_WMS_PackageDetailImport &= ", [UseByDate] "
            GetSQL_WMS_PackageDetailImport &= ", [SerialBatch] "
            GetSQL_WMS_PackageDetailImport &= ", [Quantity] "
            GetSQL_WMS_PackageDetailImport &= ", [UOMID] "
            GetSQL_WMS_PackageDetailImport &= ", [DateTimePrinted] "
            GetSQL_WMS_PackageDetailImport &= ", [DocumentID] "
            GetSQL_WMS_PackageDetailImport &= ", [DocumentType] "
            GetSQL_WMS_PackageDetailImport &= ", [ImportStatus] "

            GetSQL_WMS_PackageDetailImport &= " FROM [WMS_PackageDetailImport] "
            GetSQL_WMS_PackageDetailImport &= sCondition
        Catch excError As Exception
            GetSQL_WMS_PackageDetailImport = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Counting counterpart of the SELECT builder, with the same rule for sCondition. Its result
    ''' has a single value in the first column, which Count_PackageDetailImport reads.
    ''' </summary>
    Public Shared Function GetSQL_Count_PackageDetailImport(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_Count_PackageDetailImport = ""
        Try
            GetSQL_Count_PackageDetailImport = " SELECT "
            GetSQL_Count_PackageDetailImport &= " COUNT(*) "
            GetSQL_Count_PackageDetailImport &= " FROM [WMS_PackageDetailImport] "
            GetSQL_Count_PackageDetailImport &= sCondition
        Catch excError As Exception
            GetSQL_Count_PackageDetailImport = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overload for a numeric ID: it wraps the ID as " WHERE [ID] = n" and delegates to the clause
    ''' overload.
    ''' </summary>
    Public Shared Function GetWMS_PackageDetailImport(ByVal lWMS_PackageDetailImportID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_PackageDetailImport
        GetWMS_PackageDetailImport = New cls_WMS_PackageDetailImport
        Try
            GetWMS_PackageDetailImport = GetWMS_PackageDetailImport(" WHERE [ID] = " & lWMS_PackageDetailImportID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SELECT built from sSearchClause and maps only the first returned row. No ORDER BY
    ''' is added, so when several rows match, the database decides which one comes first.
    ''' </summary>
    Public Shared Function GetWMS_PackageDetailImport(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_PackageDetailImport
        GetWMS_PackageDetailImport = New cls_WMS_PackageDetailImport

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_PackageDetailImport(typConnection, sSearchClause)
            GetWMS_PackageDetailImport = Populate_WMS_PackageDetailImport(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes the count into the ByRef lReturnedCount and returns True only when the count query
    ''' yields a row. On an empty result or an error, lReturnedCount keeps the caller's value and
    ''' the result is False.
    ''' </summary>
    Public Shared Function Count_PackageDetailImport(ByVal sCountWhereClause As String, ByRef lReturnedCount As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Count_PackageDetailImport = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Count_PackageDetailImport(typConnection, sCountWhereClause)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.True
                    'no records
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' Case Else covers False and any other value, and reads the single COUNT(*)
                    ' cell at row 0, column 0.
                    lReturnedCount = dtsDataSet.Tables(0).Rows(0).Item(0)
                    Count_PackageDetailImport = True
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the import row that belongs to typBatchCard and replaces the ByRef typImportRec
    ''' with it. It returns True when the card is not on the auto-import work centre, when a row is
    ''' found, or when the user answers Yes after a miss. It returns False on No or on an exception,
    ''' because the result starts as Nothing, which is False for a Boolean.
    ''' </summary>
    Public Shared Function FindImportedRecord(ByVal typBatchCard As cls_FML_BatchCard, ByRef typImportRec As cls_WMS_PackageDetailImport, ByVal typConnection As clsConnectionVars, Optional ByVal typBCDefault As clsDefaultValueVar = Nothing) As Boolean
        FindImportedRecord = Nothing
        Try
            ' The defaults are loaded only when the caller did not pass them in, so passing one
            ' clsDefaultValueVar lets repeated calls reuse it.
            If typBCDefault Is Nothing Then
                typBCDefault = New clsDefaultValueVar(typConnection, "BATCH_CARD")
            End If
            Dim sWhereClause As String = ""
            ' Val turns the stored default into a number, giving 0 for text that does not start
            ' with digits. Only batch cards on that work centre take part in the lookup.
            If typBatchCard.FMWorkCentre.WorkCentreID <> Val(typBCDefault.GetValue("AUTO_IMPORT_WORKCENTRE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) Then
                Return True
            End If
            ' A known ID is searched directly but is still restricted to ImportStatus 1,
            ' DocumentType 1 and this card's ID. A row reset to 0 by UndoImportedRecord, or tied
            ' to another card, is therefore not returned. Without an ID, the row is matched on
            ' product code, serial batch, quantity and print time.
            If typImportRec.ID > 0 Then
                sWhereClause = " WHERE [ID] = " & typImportRec.ID
                sWhereClause &= " AND [ImportStatus] = " & 1
                sWhereClause &= " AND [DocumentType] = " & 1
                sWhereClause &= " AND [DocumentID] = " & typBatchCard.ID.ToString
            Else
                sWhereClause = " WHERE [DocumentType] = " & 1
                sWhereClause &= " AND [ImportStatus] = " & 1
                sWhereClause &= " AND [DocumentID] = " & typBatchCard.ID.ToString

                sWhereClause &= " AND [ProductCode] = " & typConnection.dbcConnector.Str2SQL(typImportRec.ProductCode)
                sWhereClause &= " AND [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(typImportRec.SerialBatch)
                sWhereClause &= " AND [Quantity] = " & typImportRec.Quantity
                sWhereClause &= " AND [DateTimePrinted] = " & typConnection.dbcConnector.Date2SQL(typImportRec.DateTimePrinted)
            End If
            ' typImportRec is overwritten even when nothing matches, so after a miss the caller's
            ' object no longer holds the search values it passed in.
            typImportRec = GetWMS_PackageDetailImport(sWhereClause, typConnection)
            ' A zero ID after the lookup means no row matched. The user is then asked through the
            ' "clsPackageDetailImport_1" message, and only a No answer makes the method return
            ' False.
            If typImportRec.ID = 0 Then
                If typConnection.chlHandler.MLMsg_Handler("clsPackageDetailImport_1", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question) = MsgBoxResult.No Then
                    Return False
                End If
            End If
            Return True
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Resets the import row tied to a reversal batch card by setting ImportStatus to 0 and saving
    ''' it. After that, FindImportedRecord no longer matches the row, because it looks only for
    ''' status 1. Non-reversal cards and cards off the auto-import work centre return True without
    ''' any change.
    ''' </summary>
    Public Shared Function UndoImportedRecord(ByVal typBatchCard As cls_FML_BatchCard, ByVal typImportRec As cls_WMS_PackageDetailImport, ByVal typConnection As clsConnectionVars, Optional ByVal typBCDefault As clsDefaultValueVar = Nothing) As Boolean
        UndoImportedRecord = Nothing
        Try

            ' The reversal check comes before the defaults are loaded, so non-reversal cards never
            ' read clsDefaultValueVar.
            If Not typBatchCard._IsReversal Then
                Return True
            End If
            If typBCDefault Is Nothing Then
                typBCDefault = New clsDefaultValueVar(typConnection, "BATCH_CARD")
            End If
            If typBatchCard.FMWorkCentre.WorkCentreID <> Val(typBCDefault.GetValue("AUTO_IMPORT_WORKCENTRE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) Then
                Return True
            End If
            ' With no ID there is no row to update. Exit Function leaves the result at its initial
            ' Nothing, so the caller gets False.
            If typImportRec.ID = 0 Then
                Exit Function
            End If
            typImportRec.ImportStatus = 0
            ' The result mirrors UpdateWMS_PackageDetailImport. The whole record is rewritten, so
            ' the other fields of typImportRec must still match the stored row, or they are
            ' changed too.
            Return UpdateWMS_PackageDetailImport(typImportRec, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
