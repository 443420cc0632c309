''' <summary>
''' Maps rows of the BarcodeScanLog table to cls_BarcodeScanLog objects and builds the SQL that
''' writes them back. A read by ID becomes a WHERE clause, the select builder adds it to a fixed
''' column list, the connector runs it, and Populate_BarcodeScanLog copies the first row into a new
''' object. Insert and update open a transaction on the shared typConnection.dbcConnector, run the
''' text from the matching GetSQL_ builder, then commit, or roll back on failure. Errors are
''' reported through typConnection.chlHandler rather than thrown, so callers get a default object,
''' False, or a fallback string. The column lists in the select, insert and update builders must
''' stay in step with the fields Populate reads.
''' </summary>
Public Class clsBarcodeScanLog
    ''' <summary>
    ''' DatasetIsEmpty has three outcomes. True returns a new object with default fields, so an ID
    ''' that matches nothing gives ID 0. False maps row iRow of the first table. Any other value
    ''' reports the connector's stored error. If iRow is out of range, Rows throws before any field
    ''' is set, and the catch returns the default object. Fields are filled in order, so a failed
    ''' conversion partway through leaves the earlier fields set and the later ones at their
    ''' defaults.
    ''' </summary>
    Public Shared Function Populate_BarcodeScanLog(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_BarcodeScanLog
        Dim typTemp As New cls_BarcodeScanLog
        Dim dtrRow As DataRow
        Dim tfeError As DBConnector.TrueFalseErrorType

        Try
            tfeError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeError = DBConnector.TrueFalseErrorType.True Then
                'Bad ID Generates No Results...
            ElseIf tfeError = DBConnector.TrueFalseErrorType.False Then
                dtrRow = dtsDataset.Tables(0).Rows(iRow)
                With dtrRow
                    typTemp.ID = CLng(.Item("ID"))
                    typTemp.Barcode = .Item("Barcode").ToString
                    ' Only ScanDate is checked for NULL here; a NULL in any other column makes its
                    ' conversion throw, which the catch reports.
                    If Not IsDBNull(.Item("ScanDate")) Then typTemp.ScanDate = CDate(.Item("ScanDate"))
                    typTemp.UserID = CLng(.Item("UserID"))
                    typTemp.WarehouseID = CLng(.Item("WarehouseID"))
                    typTemp.DepotID = CLng(.Item("DepotID"))
                    typTemp.ManifestID = CLng(.Item("ManifestID"))
                    typTemp.ScanActionID = CLng(.Item("ScanActionID"))
                    typTemp.ManifestQueueID = CLng(.Item("ManifestQueueID"))
                    typTemp.DepotDockLocationID = CLng(.Item("DepotDockLocationID"))
                    typTemp.ScanQuantity = CDec(.Item("ScanQuantity"))
                    typTemp.CNItemLineID = CLng(.Item("CNItemLineID"))
                End With
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTemp
    End Function
    ''' <summary>
    ''' The transaction is opened before the SQL is built, so every exit path below has one to roll
    ''' back. The result is True only when both the statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateBarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As clsConnectionVars) As Boolean
        UpdateBarcodeScanLog = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_BarcodeScanLog(typBarcodeScanLog, typConnection)
            UpdateBarcodeScanLog = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit is tried only after a successful execute. Its result replaces the function
            ' value, so a failed commit also falls into the rollback branch below.
            If UpdateBarcodeScanLog Then UpdateBarcodeScanLog = typConnection.dbcConnector.CommitTransaction()

            ' Handle errors...
            If UpdateBarcodeScanLog = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same transaction pattern as UpdateBarcodeScanLog. On failure it also clears the
    ''' connector's stored error after reporting it.
    ''' </summary>
    Public Shared Function InsertBarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As clsConnectionVars) As Boolean
        InsertBarcodeScanLog = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_BarcodeScanLog(typBarcodeScanLog, typConnection)
            InsertBarcodeScanLog = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertBarcodeScanLog Then InsertBarcodeScanLog = typConnection.dbcConnector.CommitTransaction()

            ' Handle errors...
            If InsertBarcodeScanLog = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been passed to the handler.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' An empty Barcode is reported and yields an empty string, and no SQL is built. ID is not in
    ''' the column list, so this statement never sets it. Text and date values go through the
    ''' connector's Str2SQL and Date2SQL; whole-number IDs are joined as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_BarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As clsConnectionVars) As String
        GetSQL_Insert_BarcodeScanLog = ""
        Try
            With typBarcodeScanLog
                ' VB string comparison treats Nothing as equal to "", so a Barcode that was never
                ' set is rejected here too.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                Else
                    GetSQL_Insert_BarcodeScanLog = " INSERT INTO [BarcodeScanLog] "
                    GetSQL_Insert_BarcodeScanLog &= " ( "
                    GetSQL_Insert_BarcodeScanLog &= "  [Barcode] "
                    GetSQL_Insert_BarcodeScanLog &= ", [ScanDate] "
                    GetSQL_Insert_BarcodeScanLog &= ", [UserID] "
                    GetSQL_Insert_BarcodeScanLog &= ", [WarehouseID] "
                    GetSQL_Insert_BarcodeScanLog &= ", [DepotID] "
                    GetSQL_Insert_BarcodeScanLog &= ", [ManifestID] "
                    GetSQL_Insert_BarcodeScanLog &= ", [ScanActionID] "
                    GetSQL_Insert_BarcodeScanLog &= ", [ManifestQueueID] "
                    GetSQL_Insert_BarcodeScanLog &= ", [DepotDockLocationID] "
                    GetSQL_Insert_BarcodeScanLog &= ", [ScanQuantity] "
                    GetSQL_Insert_BarcodeScanLog &= ", [CNItemLineID] "
                    GetSQL_Insert_BarcodeScanLog &= " ) "
                    GetSQL_Insert_BarcodeScanLog &= " VALUES "
                    GetSQL_Insert_BarcodeScanLog &= " ( "
                    GetSQL_Insert_BarcodeScanLog &= "  " & typConnection.dbcConnector.Str2SQL(.Barcode)
                    GetSQL_Insert_BarcodeScanLog &= ", " & typConnection.dbcConnector.Date2SQL(.ScanDate)
                    GetSQL_Insert_BarcodeScanLog &= ", " & .UserID
                    GetSQL_Insert_BarcodeScanLog &= ", " & .WarehouseID
                    GetSQL_Insert_BarcodeScanLog &= ", " & .DepotID
                    GetSQL_Insert_BarcodeScanLog &= ", " & .ManifestID
                    GetSQL_Insert_BarcodeScanLog &= ", " & .ScanActionID
                    GetSQL_Insert_BarcodeScanLog &= ", " & .ManifestQueueID
                    GetSQL_Insert_BarcodeScanLog &= ", " & .DepotDockLocationID
                    ' The invariant culture keeps the decimal point a dot. In a comma-decimal
                    ' culture, 2.5 would become "2,5", which would add an extra value to the
                    ' VALUES list.
                    GetSQL_Insert_BarcodeScanLog &= ", " & .ScanQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    GetSQL_Insert_BarcodeScanLog &= ", " & .CNItemLineID
                    GetSQL_Insert_BarcodeScanLog &= " ) "
                End If
            End With

        Catch excError As Exception
            ' On an exception the caller receives a call to LogCriticalError naming this method,
            ' not an empty string, and runs that statement in place of the insert.
            GetSQL_Insert_BarcodeScanLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Applies the same Barcode check as the insert builder, then overwrites every column except ID
    ''' for the row whose ID matches. For example, ID 42 ends the text with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_BarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As clsConnectionVars) As String
        GetSQL_Update_BarcodeScanLog = ""
        Try
            With typBarcodeScanLog
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                Else
                    GetSQL_Update_BarcodeScanLog = " UPDATE [BarcodeScanLog] "
                    GetSQL_Update_BarcodeScanLog &= " SET "
                    GetSQL_Update_BarcodeScanLog &= "  [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                    GetSQL_Update_BarcodeScanLog &= ", [ScanDate] = " & typConnection.dbcConnector.Date2SQL(.ScanDate)
                    GetSQL_Update_BarcodeScanLog &= ", [UserID] = " & .UserID
                    GetSQL_Update_BarcodeScanLog &= ", [WarehouseID] = " & .WarehouseID
                    GetSQL_Update_BarcodeScanLog &= ", [DepotID] = " & .DepotID
                    GetSQL_Update_BarcodeScanLog &= ", [ManifestID] = " & .ManifestID
                    GetSQL_Update_BarcodeScanLog &= ", [ScanActionID] = " & .ScanActionID
                    GetSQL_Update_BarcodeScanLog &= ", [ManifestQueueID] = " & .ManifestQueueID
                    GetSQL_Update_BarcodeScanLog &= ", [DepotDockLocationID] = " & .DepotDockLocationID
                    ' Uses the invariant culture for the same reason as the insert: a comma
                    ' decimal separator would split the value in the SET list.
                    GetSQL_Update_BarcodeScanLog &= ", [ScanQuantity] = " & .ScanQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    GetSQL_Update_BarcodeScanLog &= ", [CNItemLineID] = " & .CNItemLineID
                    GetSQL_Update_BarcodeScanLog &= " WHERE "
                    GetSQL_Update_BarcodeScanLog &= " [ID] "
                    GetSQL_Update_BarcodeScanLog &= " = " & .ID
                End If
            End With

        Catch excError As Exception
            GetSQL_Update_BarcodeScanLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Applies no field checks and needs only the ID. Nothing in this class runs the returned text;
    ''' the caller executes it. T-SQL accepts DELETE without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_BarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As clsConnectionVars) As String
        GetSQL_Delete_BarcodeScanLog = ""
        Try
            GetSQL_Delete_BarcodeScanLog = " DELETE [BarcodeScanLog] "
            GetSQL_Delete_BarcodeScanLog &= " WHERE "
            GetSQL_Delete_BarcodeScanLog &= " [ID] = " & typBarcodeScanLog.ID
        Catch excError As Exception
            GetSQL_Delete_BarcodeScanLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause with no separator, so it must start
    ''' with a space and its own keyword, as in " WHERE [ID] = 5". An empty condition selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_BarcodeScanLog(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_BarcodeScanLog = ""
        Try
            GetSQL_BarcodeScanLog = " SELECT "
            GetSQL_BarcodeScanLog &= "  [ID] "
            GetSQL_BarcodeScanLog &= ", [Barcode] "
            GetSQL_BarcodeScanLog &= ", [ScanDate] "
            GetSQL_BarcodeScanLog &= ", [UserID] "
            GetSQL_BarcodeScanLog &= ", [WarehouseID] "
            GetSQL_BarcodeScanLog &= ", [DepotID] "
            GetSQL_BarcodeScanLog &= ", [ManifestID] "
            GetSQL_BarcodeScanLog &= ", [ScanActionID] "
            GetSQL_BarcodeScanLog &= ", [ManifestQueueID] "
            GetSQL_BarcodeScanLog &= ", [DepotDockLocationID] "
            GetSQL_BarcodeScanLog &= ", [ScanQuantity] "
            GetSQL_BarcodeScanLog &= ", [CNItemLineID] "
            GetSQL_BarcodeScanLog &= " FROM [BarcodeScanLog] "
            GetSQL_BarcodeScanLog &= sCondition
        Catch excError As Exception
            GetSQL_BarcodeScanLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Turns the ID into a clause, so 7 becomes " WHERE [ID] = 7", and passes it to the String
    ''' overload below. The object is created first so that an exception still returns a default
    ''' instance.
    ''' </summary>
    Public Shared Function GetBarcodeScanLog(lBarcodeScanLogID As Long, typConnection As clsConnectionVars) As cls_BarcodeScanLog
        GetBarcodeScanLog = New cls_BarcodeScanLog
        Try
            GetBarcodeScanLog = GetBarcodeScanLog(" WHERE [ID] = " & lBarcodeScanLogID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Only row 0 is mapped, because Populate is called without iRow. When a clause matches several
    ''' rows, the caller gets only the first one in the order the server returns them, unless the
    ''' clause includes its own ORDER BY.
    ''' </summary>
    Public Shared Function GetBarcodeScanLog(sSearchClause As String, typConnection As clsConnectionVars) As cls_BarcodeScanLog
        GetBarcodeScanLog = New cls_BarcodeScanLog
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_BarcodeScanLog(typConnection, sSearchClause)
            GetBarcodeScanLog = Populate_BarcodeScanLog(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
