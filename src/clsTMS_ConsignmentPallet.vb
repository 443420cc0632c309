''' <summary>
''' Shared helpers that build and run SQL for the TMS_ConsignmentPallet table. Errors go to
''' chlHandler rather than being thrown, and the functions return False, an empty string or a
''' default object instead.
''' </summary>
Public Class clsTMS_ConsignmentPallet
    ''' <summary>
    ''' Populates an instance of cls_TMS_ConsignmentPallet
    '''	with values from a dataset
    ''' </summary>
    ''' <param name="dtsDataset">The dataset containing a row of data to transfer into the object</param>
    ''' <param name="typConnection">The connection variable used to connect to the data</param>
    ''' <param name="lRow">Optional value of the row to populate from, default is 0</param>
    ''' <returns>A populated class object</returns>
    Public Shared Function Populate_TMS_ConsignmentPallet(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ConsignmentPallet

        ' Created first so the caller never receives Nothing. An empty dataset or a connector
        ' error leaves this object at its defaults, with ID 0.
        Populate_TMS_ConsignmentPallet = New cls_TMS_ConsignmentPallet

        Try

            Dim tfeResult As DBConnector.TrueFalseErrorType

            tfeResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If tfeResult = DBConnector.TrueFalseErrorType.False Then

                With Populate_TMS_ConsignmentPallet

                    Dim rowItem As DataRow

                    ' An lRow past the last row throws here and is reported by the Catch, so the
                    ' caller gets the unpopulated object.
                    rowItem = dtsDataset.Tables(0).Rows(lRow)

                    .ID = rowItem.Item("ID")
                    .ConsignmentID = rowItem.Item("ConsignmentID")
                    .PalletCompanyID = rowItem.Item("PalletCompanyID")
                    .QtyIn = rowItem.Item("QtyIn")
                    .QtyOut = rowItem.Item("QtyOut")
                    ' ToString turns a database null into an empty string. A null in any other
                    ' column throws, leaving the later fields at their defaults.
                    .PalletTransferNo = rowItem.Item("PalletTransferNo").ToString
                    .QtyExchange = rowItem.Item("QtyExchange")

                End With

            ElseIf tfeResult = DBConnector.TrueFalseErrorType.True Then

                'This block is not required. It is put here purely as a visual indicator
                'No records were found - Don't do anything

            ElseIf tfeResult = DBConnector.TrueFalseErrorType.Error Then

                'An error has occurred
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        'Return the populated variable
        Exit Function

    End Function

    ''' <summary>
    ''' Update from parameters into the database
    ''' </summary>
    ''' <returns>Success(True) or Failure(False)</returns>
    ''' <remarks>The database updated is identified using the ID property of the cls_TMS_ConsignmentPallet parameter</remarks>
    Public Shared Function UpdateTMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As clsConnectionVars) As Boolean

        UpdateTMS_ConsignmentPallet = False

        Try

            Dim sSQL As String = ""

            'Get the SQL required to perform the required action
            sSQL = GetSQL_Update_TMS_ConsignmentPallet(typTMS_ConsignmentPallet, typConnection)

            'Execute the SQL
            UpdateTMS_ConsignmentPallet = typConnection.dbcConnector.ExecSQL(sSQL)

            ' ExecSQL reports failure only through its return value, so the connector's stored
            ' exception is passed on here.
            If UpdateTMS_ConsignmentPallet = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Inserts a new record into a database, using values from an instance of cls_TMS_ConsignmentPallet
    ''' </summary>
    ''' <param name="typTMS_ConsignmentPallet">The populated cls_TMS_ConsignmentPallet object to insert into the database</param>
    ''' <param name="typConnection">The connection variables to associate with the object and the database to connect to</param>
    Public Shared Function InsertTMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As clsConnectionVars) As Boolean

        InsertTMS_ConsignmentPallet = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_ConsignmentPallet(typTMS_ConsignmentPallet, typConnection)

            '-------------------------------------------------------------------------------------------------------------------
            ' Execute the SQL
            '-------------------------------------------------------------------------------------------------------------------
            InsertTMS_ConsignmentPallet = typConnection.dbcConnector.ExecSQL(sSQL)

            ' ExecSQL reports failure only through its return value, so the connector's stored
            ' exception is passed on here.
            If InsertTMS_ConsignmentPallet = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Form the SQL necessary to insert a new record into a database
    ''' </summary>
    ''' <param name="typTMS_ConsignmentPallet">The populated cls_TMS_ConsignmentPallet object to insert into the database</param>
    ''' <param name="typConnection">The connection variables to associate with the object and the database to connect to</param>
    ''' <returns>A populated INSERT SQL query to insert a record</returns>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_TMS_ConsignmentPallet = ""

        Try

            With typTMS_ConsignmentPallet

                ' ID is left out of the column list, so the new row's ID is whatever the table
                ' assigns, not the object's ID.
                GetSQL_Insert_TMS_ConsignmentPallet = " INSERT INTO [TMS_ConsignmentPallet] "
                GetSQL_Insert_TMS_ConsignmentPallet += " ( "
                GetSQL_Insert_TMS_ConsignmentPallet += "  [ConsignmentID] "
                GetSQL_Insert_TMS_ConsignmentPallet += ", [PalletCompanyID] "
                GetSQL_Insert_TMS_ConsignmentPallet += ", [QtyIn] "
                GetSQL_Insert_TMS_ConsignmentPallet += ", [QtyOut] "
                GetSQL_Insert_TMS_ConsignmentPallet += ", [PalletTransferNo] "
                GetSQL_Insert_TMS_ConsignmentPallet += ", [QtyExchange] "
                GetSQL_Insert_TMS_ConsignmentPallet += " ) "
                GetSQL_Insert_TMS_ConsignmentPallet += " VALUES "
                GetSQL_Insert_TMS_ConsignmentPallet += " ( "
                GetSQL_Insert_TMS_ConsignmentPallet += "  " & .ConsignmentID
                GetSQL_Insert_TMS_ConsignmentPallet += ", " & .PalletCompanyID
                GetSQL_Insert_TMS_ConsignmentPallet += ", " & .QtyIn
                GetSQL_Insert_TMS_ConsignmentPallet += ", " & .QtyOut
                ' PalletTransferNo is the only text column, so it alone goes through Str2SQL.
                GetSQL_Insert_TMS_ConsignmentPallet += ", " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)
                GetSQL_Insert_TMS_ConsignmentPallet += ", " & .QtyExchange
                GetSQL_Insert_TMS_ConsignmentPallet += " ) "

            End With

        Catch ex As Exception

            ' On failure a call to the logging procedure replaces any partly built statement, so
            ' the caller never runs incomplete SQL.
            GetSQL_Insert_TMS_ConsignmentPallet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Form SQL necessary to update the database from the key values in a cls_TMS_ConsignmentPallet object
    ''' </summary>
    ''' <param name="typTMS_ConsignmentPallet">The cls_TMS_ConsignmentPallet object to form the SQL for... Updating occurs using the ID parameter ID</param>
    ''' <param name="typConnection">The connection variable to associate with the object and database</param>
    ''' <returns>A SQL statement necessary to update the database from the parameter</returns>
    Public Shared Function GetSQL_Update_TMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_TMS_ConsignmentPallet = ""

        Try

            With typTMS_ConsignmentPallet

                ' An empty PalletTransferNo is rejected: the error is reported and an empty string
                ' is returned instead of SQL.
                If .PalletTransferNo = "" Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[PalletTransferNo] cannot be empty.", MsgBoxStyle.Critical)

                    Exit Function

                End If

                GetSQL_Update_TMS_ConsignmentPallet = " UPDATE [TMS_ConsignmentPallet] "
                GetSQL_Update_TMS_ConsignmentPallet += " SET "
                GetSQL_Update_TMS_ConsignmentPallet += "  [ConsignmentID] = " & .ConsignmentID
                GetSQL_Update_TMS_ConsignmentPallet += ", [PalletCompanyID] = " & .PalletCompanyID
                GetSQL_Update_TMS_ConsignmentPallet += ", [QtyIn] = " & .QtyIn
                GetSQL_Update_TMS_ConsignmentPallet += ", [QtyOut] = " & .QtyOut
                GetSQL_Update_TMS_ConsignmentPallet += ", [PalletTransferNo] = " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)
                GetSQL_Update_TMS_ConsignmentPallet += ", [QtyExchange] = " & .QtyExchange
                GetSQL_Update_TMS_ConsignmentPallet += " WHERE "
                GetSQL_Update_TMS_ConsignmentPallet += " [ID] "
                GetSQL_Update_TMS_ConsignmentPallet += " = "
                ' Only ID selects the row, so the object must carry the ID of the row it was read
                ' from.
                GetSQL_Update_TMS_ConsignmentPallet &= .ID

            End With

        Catch ex As Exception

            ' On failure a call to the logging procedure replaces any partly built statement.
            GetSQL_Update_TMS_ConsignmentPallet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Form the SQL necessary to delete a TMS_ConsignmentPallet record
    ''' </summary>
    ''' <param name="typTMS_ConsignmentPallet">The cls_TMS_ConsignmentPallet object to be deleted from the database</param>
    ''' <param name="typConnection">the connection variables</param>
    ''' <returns>The SQL delete query</returns>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_TMS_ConsignmentPallet = ""

        Try

            GetSQL_Delete_TMS_ConsignmentPallet = " DELETE [TMS_ConsignmentPallet] "
            GetSQL_Delete_TMS_ConsignmentPallet += " WHERE "
            ' Removes at most the single row with this ID.
            GetSQL_Delete_TMS_ConsignmentPallet += " [ID] = " & typTMS_ConsignmentPallet.ID

        Catch ex As Exception

            GetSQL_Delete_TMS_ConsignmentPallet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Forms the Delete SQL required to remove TMS_ConsignmentPallet records by ConsignmentID
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID = ""

        Try

            GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID = " DELETE [TMS_ConsignmentPallet] "
            GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID += " WHERE "
            ' Removes every pallet row of the consignment. SaveConsignmentPallet relies on this
            ' before it reinserts the current set.
            GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID += " [ConsignmentID] = " & lConsignmentID

        Catch ex As Exception

            GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Form the SQL necessary to retrieve a TMS_ConsignmentPallet Record
    ''' </summary>
    ''' <param name="sCondition">A condition clause to be used in the SQL</param>
    ''' <param name="typConnection">The connection vars to use to make the universal changes</param>
    ''' <returns>A SQL query executable to return the required data</returns>
    Public Shared Function GetSQL_TMS_ConsignmentPallet(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        GetSQL_TMS_ConsignmentPallet = ""

        Try

            GetSQL_TMS_ConsignmentPallet = " SELECT "
            GetSQL_TMS_ConsignmentPallet += "  [ID] "
            GetSQL_TMS_ConsignmentPallet += ", [ConsignmentID] "
            GetSQL_TMS_ConsignmentPallet += ", [PalletCompanyID] "
            GetSQL_TMS_ConsignmentPallet += ", [QtyIn] "
            GetSQL_TMS_ConsignmentPallet += ", [QtyOut] "
            GetSQL_TMS_ConsignmentPallet += ", [PalletTransferNo] "
            GetSQL_TMS_ConsignmentPallet += ", [QtyExchange] "
            GetSQL_TMS_ConsignmentPallet += " FROM [TMS_ConsignmentPallet] "
            ' The condition is appended right after the table name with no separator, so it must
            ' begin with a space, as in " WHERE [ID] = 5". An empty condition returns every row.
            GetSQL_TMS_ConsignmentPallet += sCondition

        Catch ex As Exception

            GetSQL_TMS_ConsignmentPallet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Replaces all pallet rows of a consignment with its PalletDetail list. The delete and every
    ''' insert are joined into one batch and sent together through ExecTransaction. An empty
    ''' PalletDetail deletes the consignment's pallets and inserts none. Row IDs are not kept,
    ''' because each insert leaves ID out.
    ''' </summary>
    Public Shared Function SaveConsignmentPallet(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As Boolean

        SaveConsignmentPallet = False

        Try

            Dim sSQL As String = ""

            'First delete all the related Items for the recieved consignment
            sSQL = GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID(typConsignment.ID, typConnection) & vbCrLf

            'Then insert all the pallets into the table.
            For Each typPallet As cls_TMS_ConsignmentPallet In typConsignment.PalletDetail
                ' Sets the ConsignmentID on the caller's own pallet objects as well, not only in
                ' the SQL.
                typPallet.ConsignmentID = typConsignment.ID
                sSQL &= GetSQL_Insert_TMS_ConsignmentPallet(typPallet, typConnection) & vbCrLf
            Next

            ' Returns False when the batch fails. An exception while building it also returns
            ' False, because the initial value is never replaced.
            SaveConsignmentPallet = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns a populated cls_TMS_ConsignmentPallet object based upon the lTMS_ConsignmentPalletID parameter provided
    ''' </summary>
    ''' <param name="lTMS_ConsignmentPalletID">The ID of the cls_TMS_ConsignmentPallet object to return</param>
    ''' <param name="typConnection">The connection variables to associate with the cls_TMS_ConsignmentPallet and the database</param>
    ''' <returns>A cls_TMS_ConsignmentPallet instance, representative of the data in the database</returns>
    ''' <remarks>ID is the primary key, returning one instance of an object, if it exists</remarks>
    Public Shared Function GetTMS_ConsignmentPallet(ByVal lTMS_ConsignmentPalletID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentPallet

        GetTMS_ConsignmentPallet = New cls_TMS_ConsignmentPallet

        Try

            ' The concatenation yields a String, so this calls the search-clause overload. For
            ' example, ID 42 gives " WHERE [ID] = 42".
            GetTMS_ConsignmentPallet = GetTMS_ConsignmentPallet(" WHERE [ID] = " & lTMS_ConsignmentPalletID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Returns a populated cls_TMS_ConsignmentPallet object based upon the sSearchClause parameter provided
    ''' </summary>
    ''' <param name="sSearchClause">The criteria for selecting records to return from the database</param>
    ''' <param name="typConnection">The connection variables to associate with the cls_TMS_ConsignmentPallet and the database</param>
    ''' <returns>A cls_TMS_ConsignmentPallet instance, representative of the data in the database</returns>
    ''' <remarks>Will return the first instance of an object, based upon the passed criteria.</remarks>
    Public Shared Function GetTMS_ConsignmentPallet(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentPallet

        GetTMS_ConsignmentPallet = New cls_TMS_ConsignmentPallet

        Try

            Dim sSQL As String = ""

            sSQL = clsTMS_ConsignmentPallet.GetSQL_TMS_ConsignmentPallet(sSearchClause, typConnection)

            ' Only the first returned row is used; any further matches are ignored.
            GetTMS_ConsignmentPallet = clsTMS_ConsignmentPallet.Populate_TMS_ConsignmentPallet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Returns a dataset of the pallets for the consignment provided
    ''' </summary>
    ''' <param name="typTMS_Consignment">The consignment whose pallets are returned from the database</param>
    ''' <param name="typConnection">The connection variables to associate with the cls_TMS_ConsignmentPallet and the database</param>
    ''' <returns>A dataset of the consignment's pallet records</returns>
    Public Shared Function GetConsignmentPallets(ByVal typTMS_Consignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As DataSet

        Dim sSQL As String = ""

        Try
            ' The condition is applied as given, so a consignment with no pallets returns no rows.
            sSQL = GetSQL_TMS_ConsignmentPallet(" WHERE ConsignmentID = " & typTMS_Consignment.ID, typConnection)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dstDataset) = True Then
                ' An empty result is replaced by an empty table with the same columns, so callers
                ' always get a table to bind to or add rows to.
                dstDataset = InitialiseConsignmentPalletDataset(typConnection)
            Else
                gcmlFunction.SetDefault(dstDataset, "")
            End If

            Return dstDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' After an error the dataset has no tables at all, unlike the empty-result case above.
            Return New DataSet
        End Try

    End Function

    ''' <summary>
    ''' Builds an empty dataset shaped like the SELECT in GetSQL_TMS_ConsignmentPallet. Column names
    ''' and types must stay in step with that query and with cls_TMS_ConsignmentPallet.
    ''' </summary>
    Friend Shared Function InitialiseConsignmentPalletDataset(ByVal typConnection As clsConnectionVars) As DataSet

        Try

            Dim dstDataSet As New DataSet
            ' "Table" is the name ADO.NET gives the first table it fills, so both paths look alike
            ' to callers.
            dstDataSet.Tables.Add(New DataTable("Table"))

            dstDataSet.Tables(0).Columns.Add(New DataColumn("ID", GetType(Long)))
            dstDataSet.Tables(0).Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
            dstDataSet.Tables(0).Columns.Add(New DataColumn("PalletCompanyID", GetType(Long)))
            dstDataSet.Tables(0).Columns.Add(New DataColumn("QtyIn", GetType(Double)))
            dstDataSet.Tables(0).Columns.Add(New DataColumn("QtyOut", GetType(Double)))
            dstDataSet.Tables(0).Columns.Add(New DataColumn("PalletTransferNo", GetType(String)))
            dstDataSet.Tables(0).Columns.Add(New DataColumn("QtyExchange", GetType(Double)))

            InitialiseConsignmentPalletDataset = dstDataSet

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            InitialiseConsignmentPalletDataset = New DataSet

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Raised once per queue run on every path, including early exits and exceptions, because it is
    ''' raised from Finally.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler

    ''' <summary>
    ''' Moves each queued handheld pallet row into TMS_ConsignmentPallet, one transaction per row,
    ''' and removes the row from the queue. A failure to begin a transaction or to run a step stops
    ''' the run; later rows stay queued.
    ''' </summary>
    Public Sub ProcessPDAConsignmentPalletQueue(ByVal typConnection As clsConnectionVars)

        Dim lOriginalUserID As Long? = Nothing

        Try
            Dim sSQL As String = ""
            Dim bSuccessful As Boolean = False

            Dim lstIDsProcessed As New List(Of Long)
            Dim dstDataSet As DataSet
            ' Kept so the user can be put back after it is switched for each queued row.
            lOriginalUserID = typConnection.chlHandler.UserID
            Dim lUserID As String = 0
            Dim lConsignmentID As Long = 0
            Dim lPalletCompanyID As Long = 0
            Dim strPalletTransferNo As String = ""
            Dim tfeResult As DBConnector.TrueFalseErrorType
            ' Clears any stale error so the check after a failed commit reports only an error
            ' raised during this run.
            typConnection.dbcConnector.ClearErrorException()


            ' The queue is read once. Rows queued after this point wait for the next call.
            sSQL = "SELECT * FROM PDA_ConsignmentPalletQueue" & vbCrLf
            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            tfeResult = typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)

            Select Case tfeResult
                Case DBConnector.TrueFalseErrorType.True
                    'No records
                    bSuccessful = True
                Case DBConnector.TrueFalseErrorType.False
                    'We have records here and no error has occured.
                    Dim strPDAUID As String = ""
                    For Each drwRow As DataRow In dstDataSet.Tables(0).Rows
                        ' A null in any of these columns throws, which ends the run. Rows already
                        ' committed stay moved, and the rest stay queued.
                        strPDAUID = drwRow.Item("PDAUID")
                        strPalletTransferNo = drwRow.Item("PalletTransferNo")
                        lUserID = drwRow.Item("LastUserID")
                        lConsignmentID = drwRow.Item("ConsignmentID")
                        lPalletCompanyID = drwRow.Item("PalletCompanyID")
                        ' While a row is processed, chlHandler carries the user recorded on that
                        ' row, if there is one.
                        If lUserID > 0 Then
                            typConnection.chlHandler.UserID = lUserID
                        Else
                            typConnection.chlHandler.UserID = lOriginalUserID.Value
                        End If
                        bSuccessful = typConnection.dbcConnector.BeginTransaction
                        If Not bSuccessful Then
                            Exit Sub
                        End If

                        ' This update changes nothing, but it makes the transaction hold a write
                        ' lock on the queue row until commit or rollback. Another session cannot
                        ' change or delete the row while it is being copied.
                        sSQL = "UPDATE PDA_ConsignmentPalletQueue SET PDAUID = PDAUID where id = " & drwRow.Item("ID")
                        bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bSuccessful Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        ' Upsert keyed on ConsignmentID, PalletCompanyID and PalletTransferNo. The
                        ' insert has no column list, so the nine selected columns must match the
                        ' order of the table's insertable columns. The update overwrites the
                        ' quantities instead of adding to them. For example, QtyIn 10 in the table
                        ' and 12 in the queue gives 12.
                        sSQL = "IF NOT EXISTS (SELECT ID FROM TMS_ConsignmentPallet WHERE ConsignmentID = " & lConsignmentID.ToString & vbCrLf &
                            " AND PalletCompanyID = " & lPalletCompanyID.ToString & vbCrLf &
                            " AND PalletTransferNo =" & typConnection.dbcConnector.Str2SQL(strPalletTransferNo) & ") " & vbCrLf &
                            "BEGIN " & vbCrLf &
                            " INSERT INTO TMS_ConsignmentPallet " & vbCrLf &
                            " SELECT ConsignmentID, PalletCompanyID, QtyIn, QtyOut, PalletTransferNo, QtyExchange, IsManuallyCompleted, PODID, IsOnPOD " & vbCrLf &
                            " FROM PDA_ConsignmentPalletQueue WHERE PDAUID = '" & Replace(strPDAUID, "'", "''") & "'" & vbCrLf &
                            "END " & vbCrLf &
                            " ELSE " & vbCrLf &
                            " BEGIN " & vbCrLf &
                            " UPDATE TMS_ConsignmentPallet SET " & vbCrLf &
                            " QtyIn = PDA_ConsignmentPalletQueue.QtyIn " & vbCrLf &
                            " ,QtyOut = PDA_ConsignmentPalletQueue.QtyOut " & vbCrLf &
                            " ,QtyExchange = PDA_ConsignmentPalletQueue.QtyExchange " & vbCrLf &
                            " FROM PDA_ConsignmentPalletQueue " & vbCrLf &
                            " WHERE PDA_ConsignmentPalletQueue.PDAUID = '" & Replace(strPDAUID, "'", "''") & "'" & vbCrLf &
                            " AND TMS_ConsignmentPallet.ConsignmentID = PDA_ConsignmentPalletQueue.ConsignmentID " & vbCrLf &
                            " AND TMS_ConsignmentPallet.PalletCompanyID = PDA_ConsignmentPalletQueue.PalletCompanyID " & vbCrLf &
                            " AND TMS_ConsignmentPallet.PalletTransferNo = PDA_ConsignmentPalletQueue.PalletTransferNo " & vbCrLf &
                            " END " & vbCrLf

                        bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bSuccessful Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        ' Removes the queue row inside the same transaction, so it leaves the
                        ' queue only if its copy commits.
                        sSQL = "DELETE FROM PDA_ConsignmentPalletQueue WHERE PDAUID = '" & Replace(strPDAUID, "'", "''") & "'"
                        bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bSuccessful Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        If bSuccessful Then
                            bSuccessful = typConnection.dbcConnector.CommitTransaction
                        End If
                        ' A failed commit is rolled back and reported, and the loop goes on to the
                        ' next row instead of stopping.
                        If Not bSuccessful Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        End If
                    Next


                ' A connector error while reading the queue is reported; the user is
                ' restored and the event is still raised.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case Else
            End Select
        Catch ex As Exception
            ' When chlHandler itself cannot be used, the error goes to the Windows Application
            ' event log under the source "ICS". The source is registered on first use.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim strErrorMessage As String = ""
                strErrorMessage = System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    strErrorMessage &= " is not nothing "
                Else
                    strErrorMessage &= " is nothing "
                End If
                strErrorMessage &= ", error received is: " & vbCrLf & ex.ToString
                If Not EventLog.SourceExists("ICS", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                End If
                Dim ev As New EventLog("Application", ".", "ICS")
                ev.WriteEntry(strErrorMessage, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        Finally
            ' The original user is put back on every exit path, including early exits and exceptions.
            If lOriginalUserID.HasValue Then
                typConnection.chlHandler.UserID = lOriginalUserID.Value
            End If
            ' Raised on every exit path, so listeners hear back exactly once per call.
            RaiseEvent ProcessingComplete(Me, New EventArgs)
        End Try

    End Sub

End Class
