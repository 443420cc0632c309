Option Explicit On


''' <summary>Class helps generate all the SQL statements that you'll need to work with your DB table easier.</summary>
Public Class clsUnmatchedBarcodes


'**************************************************************************************************************************************************
    '*** Normal function - Populate_List ***
    '**************************************************************************************************************************************************
    ''' <summary>Populates the typUnmatchedBarcodes list for the given dataset.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="dtsDataset">Dataset containing data from the DB.</param>
    Public Shared Function Populate_UnmatchedBarcodesList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_UnmatchedBarcodes)
        ' Returns an empty list, never Nothing, when the dataset is empty or errors. If a row
        ' fails midway, rows read before it stay in the list.
        Dim UnmatchedBarcodesList = New List(Of cls_UnmatchedBarcodes)()
        Dim typresult As DBConnector.TrueFalseErrorType

        Try

            ' Err reports the failure, False_ means rows exist, and True_ (empty) falls through,
            ' leaving the list empty.
            typresult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case typresult

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)


                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first table in the dataset is read.
                    With dtsDataset.Tables(0)
                        For Each MyRow As DataRow In .Rows
                            Dim UnmatchedBarcodes = New cls_UnmatchedBarcodes()
                            ' ID and BarcodeScanLogID are converted implicitly, so a NULL in
                            ' either throws and is caught below.
                            UnmatchedBarcodes.ID = MyRow("ID")
                            ' ToString turns a NULL barcode into an empty string instead of
                            ' failing.
                            UnmatchedBarcodes.Barcode = MyRow("Barcode").ToString()
                            UnmatchedBarcodes.BarcodeScanLogID = MyRow("BarcodeScanLogID")
                            ' A NULL ScanWhen leaves the field at Date's default value.
                            If Not IsDBNull(MyRow("ScanWhen")) Then UnmatchedBarcodes.ScanWhen = MyRow("ScanWhen")
                            UnmatchedBarcodesList.Add(UnmatchedBarcodes)
                        Next
                    End With

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return UnmatchedBarcodesList
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - Update_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Updates the record with meta data available in the parameter you pass.</summary>
    ''' <param name="typUnmatchedBarcodes">Variable containing meta data to update the record.</param>
    ''' <param name="typConnection">Database connetion settings</param>
    Public Shared Function UpdateUnmatchedBarcodes(ByVal typUnmatchedBarcodes As cls_UnmatchedBarcodes, ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True only when both execution and commit succeed. Any failure rolls back and is
        ' reported through Err_Handler.
        UpdateUnmatchedBarcodes = False

        Try
            'Begin the SQL transaction with our current DB settings.
            typConnection.dbcConnector.BeginTransaction()

            'Generate the SQL with desired parameters seen in the line.
            Dim strSQL As String = GetSQL_Update_UnmatchedBarcodes(typUnmatchedBarcodes, typConnection)

            'Execute the SQL with desired statement seen in the line.
            UpdateUnmatchedBarcodes = typConnection.dbcConnector.ExecTransaction(strSQL)

            'If updating was successful commit your changes to DB.
            If UpdateUnmatchedBarcodes Then
                ' The commit result replaces the execute result, so a failed commit also takes the
                ' rollback branch below.
                UpdateUnmatchedBarcodes = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not UpdateUnmatchedBarcodes Then
                ' Rollback comes before reporting so the transaction begun above is not left open.
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Reached from any step, including BeginTransaction and SQL generation, so rollback
            ' runs whatever stage failed.
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - Insert_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Inserts the new record with meta data available in the parameter you pass.</summary>
    ''' <param name="typUnmatchedBarcodes">Variable containing meta data to insert the record.</param>
    ''' <param name="typConnection">Database connetion settings</param>
    Public Shared Function InsertUnmatchedBarcodes(ByVal typUnmatchedBarcodes As cls_UnmatchedBarcodes, ByVal typConnection As clsConnectionVars) As Boolean
        ' Same flow as the update, except that the stored error is cleared after reporting.
        InsertUnmatchedBarcodes = False

        Try
            'Begin the SQL transaction with our current DB settings.
            typConnection.dbcConnector.BeginTransaction()

            'Generate the SQL with desired parameters seen in the line.
            Dim strSQL As String = GetSQL_Insert_UnmatchedBarcodes(typUnmatchedBarcodes, typConnection)

            'Execute the SQL with desired statement seen in the line.
            InsertUnmatchedBarcodes = typConnection.dbcConnector.ExecTransaction(strSQL)

            'If inserting was successful commit your changes to DB, otherwise give a proper message.
            If InsertUnmatchedBarcodes Then
                InsertUnmatchedBarcodes = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertUnmatchedBarcodes Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The update path leaves the stored error in place. This path clears it once it
                ' has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - Save_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Checks if the primary key is available inside the given parameter and insert or update depending on it that information is available in the DB table.</summary>
    ''' <param name="typUnmatchedBarcodes">Variable containing meta data to insert/update the record.</param>
    ''' <param name="typConnection">Database connetion settings</param>
    Public Shared Function SaveUnmatchedBarcodes(ByVal typUnmatchedBarcodes As cls_UnmatchedBarcodes, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        ' A missing row comes back as a new instance with ID 0, which routes to insert. Insert
        ' never writes ID, so the ID passed in is not kept.
        If GetUnmatchedBarcodes(typUnmatchedBarcodes.ID, typConnection).ID = 0 Then
            blnResult = InsertUnmatchedBarcodes(typUnmatchedBarcodes, typConnection)
        Else
            blnResult = UpdateUnmatchedBarcodes(typUnmatchedBarcodes, typConnection)
        End If

        Return blnResult
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - GetSQL_Insert_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Creates the insert SQL statement with the parameter you pass for a DB table.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="typUnmatchedBarcodes">Variable containing meta data to get the record.</param>
    Public Shared Function GetSQL_Insert_UnmatchedBarcodes(ByVal typUnmatchedBarcodes As cls_UnmatchedBarcodes, ByVal typConnection As clsConnectionVars) As String
        Dim strResult As String = ""

        Try
            With typUnmatchedBarcodes
                Dim mandFields As New List(Of Object)

                ' Barcode is the only mandatory field. A field added to this list is checked for
                ' Nothing and for empty text.
                mandFields = New List(Of Object)({.Barcode})

                ' The Nothing check runs first, and OrElse then skips ToString, so it is never
                ' called on a Nothing value.
                If mandFields.Any(Function(p) p Is Nothing) OrElse mandFields.Any(Function(p) p.ToString() = "") Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    ' Failed validation returns an empty statement, not SQL, after reporting the
                    ' error.
                    Return strResult
                End If

                ' ID is not in the column list, so the table supplies it.
                strResult = " INSERT INTO [UnmatchedBarcodes] "
                strResult = strResult & " ( "
                strResult = strResult & "  [Barcode] "
                strResult = strResult & ", [BarcodeScanLogID] "
                strResult = strResult & ", [ScanWhen] "
                strResult = strResult & " ) "
                strResult = strResult & " VALUES "
                strResult = strResult & " ( "
                strResult = strResult & "  " & typConnection.dbcConnector.Str2SQL(.Barcode)
                ' BarcodeScanLogID is a Long, so it is appended as plain digits without quoting.
                strResult = strResult & ", " & .BarcodeScanLogID
                ' An unset ScanWhen is written as Date's default value, in whatever form Date2SQL
                ' renders it.
                strResult = strResult & ", " & typConnection.dbcConnector.Date2SQL(.ScanWhen)
                strResult = strResult & " ) "
            End With

        Catch ex As Exception
            ' On failure the caller gets a call to LogCriticalError naming this method instead of
            ' a partial insert.
            strResult = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strResult
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - GetSQL_Update_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Creates the update SQL statement with the parameter you pass for a DB table.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="typUnmatchedBarcodes">Variable containing meta data to get the record.</param>
    Public Shared Function GetSQL_Update_UnmatchedBarcodes(ByVal typUnmatchedBarcodes As cls_UnmatchedBarcodes, ByVal typConnection As clsConnectionVars) As String
        Dim strResult As String = ""

        Try
            With typUnmatchedBarcodes
                Dim mandFields As New List(Of Object)

                mandFields = New List(Of Object)({.Barcode})

                If mandFields.Any(Function(p) p Is Nothing) OrElse mandFields.Any(Function(p) p.ToString() = "") Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Return strResult
                End If

                ' All three columns are overwritten. A partly filled object therefore replaces
                ' stored values; for example, an unset ScanWhen writes Date's default.
                strResult = " UPDATE [UnmatchedBarcodes] "
                strResult &= " SET "
                strResult &= " [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                strResult &= ", [BarcodeScanLogID] = " & .BarcodeScanLogID
                strResult &= ", [ScanWhen] = " & typConnection.dbcConnector.Date2SQL(.ScanWhen)
                ' Keyed on ID alone, so an ID with no row updates nothing.
                strResult &= " WHERE "
                strResult &= " [ID] "
                strResult &= " = "
                strResult &= .ID
            End With

        Catch ex As Exception
            strResult = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strResult
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - GetSQL_Delete_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Creates the delete SQL statement with the parameter you pass for a DB table.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="typUnmatchedBarcodes">Variable containing meta data to get the record.</param>
    Public Shared Function GetSQL_Delete_UnmatchedBarcodes(ByVal typUnmatchedBarcodes As cls_UnmatchedBarcodes, ByVal typConnection As clsConnectionVars) As String
        Dim strResult As String

        Try
            ' Deletes by ID alone; an ID matching no row deletes nothing.
            strResult = " DELETE [UnmatchedBarcodes] "
            strResult = strResult & " WHERE "
            strResult = strResult & " [ID] = " & typUnmatchedBarcodes.ID

        Catch ex As Exception
            strResult = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strResult
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - GetSQL_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Creates the select SQL statement with the parameter you pass for a DB table.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="sCondition">Condition to filter the select SQL statement's result.</param>
    Public Shared Function GetSQL_UnmatchedBarcodes(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strResult As String

        Try
            strResult = " SELECT "
            strResult = strResult & "  [ID] "
            strResult = strResult & ", [Barcode] "
            strResult = strResult & ", [BarcodeScanLogID] "
            strResult = strResult & ", [ScanWhen] "
            strResult = strResult & " FROM [UnmatchedBarcodes] "
            ' sCondition is appended as raw text. It must bring its own keyword and leading space,
            ' for example " WHERE [ID] = 5".
            strResult = strResult & sCondition

        Catch ex As Exception
            strResult = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strResult
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - Get_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Gets the record information based on the primary key.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="lUnmatchedBarcodesID">Primary key</param>
    Public Shared Function GetUnmatchedBarcodes(ByVal lUnmatchedBarcodesID As Long, ByVal typConnection As clsConnectionVars) As cls_UnmatchedBarcodes
        Dim UnmatchedBarcodes As New cls_UnmatchedBarcodes
        Try
            ' Returns at most one record. A missing ID yields a new instance with ID 0.
            UnmatchedBarcodes = GetUnmatchedBarcodes(" WHERE [ID] = " & lUnmatchedBarcodesID, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return UnmatchedBarcodes
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - Get_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Gets the record information based on the selected record or condition.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="sSearchClause">Where clause to get the data.</param>
    Public Shared Function GetUnmatchedBarcodes(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_UnmatchedBarcodes
        Try
            Dim UnmatchedBarcodesList As List(Of cls_UnmatchedBarcodes)
            Dim strSQL As String = GetSQL_UnmatchedBarcodes(typConnection, sSearchClause)

            UnmatchedBarcodesList = Populate_UnmatchedBarcodesList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            ' Without ORDER BY, the database decides which row comes first when several match.
            If UnmatchedBarcodesList.Count > 0 Then
                Return UnmatchedBarcodesList(0)
            Else
                Return New cls_UnmatchedBarcodes
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New cls_UnmatchedBarcodes
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - ListGet_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Gets multiple record information based on the selected record or condition.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="sSearchClause">Where clause to get the data.</param>
    Public Shared Function GetUnmatchedBarcodesList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_UnmatchedBarcodes)
        Dim UnmatchedBarcodesList = New List(Of cls_UnmatchedBarcodes)()

        Try
            Dim strSQL As String = GetSQL_UnmatchedBarcodes(typConnection, sSearchClause)
            ' Nothing matching and a failed query both give an empty list.
            UnmatchedBarcodesList = Populate_UnmatchedBarcodesList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return UnmatchedBarcodesList
    End Function

    '**************************************************************************************************************************************************
    '*** Normal function - IsExist_ ***
    '**************************************************************************************************************************************************
    ''' <summary>Checks if the given code already exists in the DB table.</summary>
    ''' <param name="typConnection">Database connetion settings</param>
    ''' <param name="sCode">Barcode to check in the DB table.</param>
    ''' <param name="lExceptID">Exception for search.</param>
    Public Shared Function IsExist_UnmatchedBarcodes(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnResult As Boolean = False

        Try
            ' lExceptID leaves one row out of the check. For example, editing row 12 passes 12 so
            ' that row's own barcode is not counted. The default 0 excludes nothing unless a row
            ' has ID 0.
            Dim strSQL As String = GetSQL_UnmatchedBarcodes(typConnection, " WHERE [Barcode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' An error returns False, the same as not found, so callers cannot tell the
                    ' two apart.
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' False_ means the dataset has rows, so the barcode already exists.
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

End Class
