''' <summary>
''' Contains the function logic for the TMS_CNRegister table
''' </summary>
''' <remarks></remarks>
Public Class clsConsignmentNumber
    Implements AdvancedTextBox.iGetDetails

#Region "Public API Methods"

    ''' <summary>
    ''' Get the details of a ConsignmentNumber row and populate all the storage variables
    ''' </summary>
    ''' <param name="lConsignmentNumberID">The ID of the ConsignmentNumber to retrieve</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <returns>Valid/Invalid data filled data structure</returns>
    ''' <remarks>A valid data filled data structure returned. Otherwise, an empty data structure is returned</remarks>
    Public Overloads Shared Function GetConsignmentNumber(ByVal lConsignmentNumberID As Long, ByVal typConnection As clsConnectionVars) As cls_CNRegister
        ' The record starts blank (ID 0, empty ConsignmentNumber), so a caller receives an object
        ' rather than Nothing when the lookup finds no row or fails.
        Dim typConsignmentNumber As New cls_CNRegister
        Try
            ' The numeric ID becomes a WHERE clause for the string overload. For example, ID 42
            ' becomes " WHERE [ID] = 42", which GetSQL_ConsignmentNumber appends directly after
            ' its FROM, so the leading space is required.
            typConsignmentNumber = GetConsignmentNumber(" WHERE [ID] = " & lConsignmentNumberID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typConsignmentNumber
    End Function

    ''' <summary>
    ''' Get the details of a ConsignmentNumber row and populate all the storage variables, given a certain condition
    ''' </summary>
    ''' <param name="sSearchClause">The where clause used to find the ConsignmentNumber to retrieve</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <returns>Valid data filled data structure</returns>
    ''' <remarks>A valid data filled data structure returned. Otherwise, 
    ''' an empty data structure is returned</remarks>
    Public Overloads Shared Function GetConsignmentNumber(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CNRegister
        ' The blank record is returned unchanged when the query errors or returns no rows. An ID
        ' of 0 in the result means no row was read here.
        Dim typConsignmentNumber As New cls_CNRegister

        Try
            Dim sSql As String = ""
            Dim dtsDataSet As DataSet

            ' sSearchClause is appended verbatim after "FROM [TMS_CNRegister]", so it must begin
            ' with a space and the WHERE keyword, as the ID overload supplies.
            sSql = GetSQL_ConsignmentNumber(sSearchClause, typConnection)

            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSql)

            ' DatasetIsEmpty gives a three-state answer. Error is reported through the handler and
            ' leaves the blank record. The False case means rows are present. True falls through
            ' to Case Else and leaves the record blank.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)

                Case False
                    ' Populate_ConsignmentNumber reads row 0 by default, which matches the single
                    ' row that the TOP 1 in the generated SELECT can return.
                    typConsignmentNumber = Populate_ConsignmentNumber(dtsDataSet, typConnection)
                Case Else
                    'No data returned for the record so there is not need for code here

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typConsignmentNumber

    End Function

    ''' <summary>
    ''' This builds one INSERT and passes it to clsCommonFunctions.CompleteTransaction, whose
    ''' Boolean result is returned as is. Any exception leads to a rollback, an error report and
    ''' False.
    ''' </summary>
    Public Shared Function InsertConsignmentNumber(ByVal typConsignmentNumber As cls_CNRegister, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bReturn As Boolean = False
            Dim sSql As String = ""

            sSql = GetSQL_Insert_ConsignmentNumber(typConsignmentNumber, typConnection) & vbCrLf

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSql)

        Catch ex As Exception
            ' The rollback is called whether or not a transaction had been begun before the
            ' exception was raised.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' This sets a register row's status, and optionally its ConsignmentID. With bWithinTxn True
    ''' the SQL runs through ExecTransaction inside the caller's open transaction, which leaves
    ''' commit or rollback to the caller. Otherwise CompleteTransaction handles it as a
    ''' self-contained transaction.
    ''' </summary>
    Public Shared Function UpdateConsignmentNumberStatus(ByVal lCNRegisterID As Long, ByVal eStatus As eConsignmentNumberStatus, ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSql As String = ""
            ' lConsignmentID is forwarded unchanged, and only values of -1 or below leave the
            ' ConsignmentID column untouched.
            sSql = GetSQL_UpdateConsignmentNumber(lCNRegisterID, eStatus, typConnection, lConsignmentID)
            ' An empty string means GetSQL_UpdateConsignmentNumber rejected the status and has
            ' already shown a message. Exit Function then returns the Boolean default False
            ' without touching the database.
            If sSql = "" Then
                Exit Function
            End If
            If bWithinTxn Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSql)
            Else
                bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSql)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            bReturn = False
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' The batch insert runs inside one transaction: every INSERT commits together, or the loop
    ''' stops at the first failure and the whole batch is rolled back.
    ''' </summary>
    Public Shared Function InsertConsignmentNumber(ByVal typConsignmentNumber() As cls_CNRegister, ByVal typConnection As clsConnectionVars) As Boolean
        ' bReturn starts False. With an empty array the loop never runs, so the commit is skipped
        ' and the rollback-and-report branch runs.
        Dim bReturn As Boolean
        Try
            Dim sSql As String = ""

            typConnection.dbcConnector.BeginTransaction()

            For iCnt As Integer = 0 To typConsignmentNumber.Length - 1
                sSql = GetSQL_Insert_ConsignmentNumber(typConsignmentNumber(iCnt), typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSql)
                ' The loop stops at the first statement that fails, so later records are never
                ' attempted.
                If Not bReturn Then Exit For
            Next

            If bReturn Then
                ' The commit's result replaces bReturn, so a failed commit also leads into the
                ' rollback branch below.
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            ' This branch is reached when an ExecTransaction or the commit returned False. The
            ' connector's last recorded exception is what gets reported.
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' One DataRow is copied into a new cls_CNRegister. lRow chooses the row (0 by default). Error
    ''' or empty datasets return the blank record, and the emptiness check repeats the one done by
    ''' GetConsignmentNumber.
    ''' </summary>
    Public Shared Function Populate_ConsignmentNumber(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CNRegister
        Dim typConsignmentNumber As New cls_CNRegister

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)

                Case False
                    ' An lRow beyond the row count throws before any field is set. The exception
                    ' is caught below, so the blank record is returned.
                    Dim dtrDatarow As DataRow = dtsDataset.Tables(0).Rows(lRow)

                    With typConsignmentNumber
                        ' The values are converted implicitly from the column objects. A DBNull in
                        ' ID, ConsignmentID, SenderReceiverID, StatusID or CreatedBy throws
                        ' mid-way, leaving the earlier fields already set. ConsignmentNumber uses
                        ' ToString, so a null there becomes an empty string.
                        .ID = dtrDatarow("ID")
                        .ConsignmentNumber = dtrDatarow("ConsignmentNumber").ToString()
                        .ConsignmentID = dtrDatarow("ConsignmentID")
                        .SenderReceiverID = dtrDatarow("SenderReceiverID")
                        .StatusID = dtrDatarow("StatusID")
                        ' When CreatedDate is null, the field keeps the default Date value.
                        If Not IsDBNull(dtrDatarow("CreatedDate")) Then
                            .CreatedDate = dtrDatarow("CreatedDate")
                        End If
                        .CreatedBy = dtrDatarow("CreatedBy")
                    End With


                    dtrDatarow = Nothing

                Case Else
                    'No data returned for the record so there is not need for code here

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typConsignmentNumber

    End Function

#End Region


#Region "SQL String Generator"

    ''' <summary>
    ''' ID is not supplied, so the database assigns it. The object's CreatedDate is ignored, and the
    ''' server's getdate() is written instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ConsignmentNumber(ByVal typConsignmentNumber As cls_CNRegister, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typConsignmentNumber
                sSql = " INSERT INTO [TMS_CNRegister] "
                sSql &= " ( "
                sSql &= "  [ConsignmentNumber] "
                sSql &= ", [ConsignmentID] "
                sSql &= ", [SenderReceiverID] "
                sSql &= ", [StatusID] "
                sSql &= ", [CreatedDate] "
                sSql &= ", [CreatedBy] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                ' Only the text column passes through Str2SQL; the numeric fields are concatenated
                ' as plain numbers. For example, ConsignmentID 5, SenderReceiverID 7, StatusID 1
                ' and CreatedBy 3 give VALUES ( <quoted number>, 5, 7, 1, getdate(), 3 ).
                sSql &= "  " & typConnection.dbcConnector.Str2SQL(.ConsignmentNumber)
                sSql &= ", " & .ConsignmentID
                sSql &= ", " & .SenderReceiverID
                sSql &= ", " & .StatusID
                sSql &= ", getdate() "
                sSql &= ", " & .CreatedBy
                sSql &= " ) "

            End With

        Catch ex As Exception

            ' On failure the returned SQL is a LogCriticalError call naming this method instead of
            ' a partly built INSERT. Executing it records the failure and inserts nothing.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' TOP 1 without ORDER BY means a condition that matches several rows yields just one of them,
    ''' and this query does not fix which.
    ''' </summary>
    Public Shared Function GetSQL_ConsignmentNumber(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql &= " SELECT TOP 1 "
            sSql &= "  [ID] "
            sSql &= ", [ConsignmentNumber] "
            sSql &= ", [ConsignmentID] "
            sSql &= ", [SenderReceiverID] "
            sSql &= ", [StatusID] "
            sSql &= ", [CreatedDate] "
            sSql &= ", [CreatedBy] "
            sSql &= " FROM [TMS_CNRegister] "
            ' sCondition is concatenated with no separator. An empty string selects the first row
            ' of the whole table.
            sSql &= sCondition

        Catch ex As Exception

            ' On failure this returns the same LogCriticalError fallback as the INSERT builder.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' The enum status is mapped to a concrete status ID from clsConsignmentNumberStatus, then the
    ''' UPDATE is built. lConsignmentID defaults to -1, which keeps ConsignmentID out of the SET
    ''' list.
    ''' </summary>
    Public Shared Function GetSQL_UpdateConsignmentNumber(ByVal lCNRegisterID As Long, ByVal eStatus As eConsignmentNumberStatus, ByVal typConnection As clsConnectionVars, Optional ByVal lConsignmentID As Long = -1) As String
        Dim sSql As String = ""

        Try
            Dim sWhere As String = ""
            Dim lStatusID As Long = 0
            ' An enum value matching none of the three cases leaves lStatusID at 0.
            Select Case eStatus
                Case eConsignmentNumberStatus.Available
                    lStatusID = clsConsignmentNumberStatus.Available.ID

                Case eConsignmentNumberStatus.Cancelled
                    lStatusID = clsConsignmentNumberStatus.Cancel.ID

                Case eConsignmentNumberStatus.Used
                    lStatusID = clsConsignmentNumberStatus.Used.ID

            End Select
            ' An unmatched enum value, or a mapped ID of 0 or less, shows a critical message with
            ' the enum's integer value. The function then exits returning the empty string, which
            ' UpdateConsignmentNumberStatus treats as "do nothing".
            If lStatusID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsConsignmentNumber_1", MsgBoxStyle.Critical, CInt(eStatus))
                Exit Function
            End If

            sWhere = "  UPDATE TMS_CNRegister "
            sWhere &= " SET StatusID = " & lStatusID

            ' Suppose Used has ID 3. Then lCNRegisterID 10 with lConsignmentID 25 gives "UPDATE
            ' TMS_CNRegister SET StatusID = 3, ConsignmentID = 25 WHERE ID = 10". A value of 0
            ' still passes this test and writes ConsignmentID = 0.
            If lConsignmentID > -1 Then
                sWhere &= ", ConsignmentID = " & lConsignmentID
            End If

            sWhere &= " WHERE ID = " & lCNRegisterID

            sSql = sWhere
        Catch ex As Exception

            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSql

    End Function
    ''' <summary>
    ''' The status ID is written raw, without the enum mapping or the below-1 check of
    ''' GetSQL_UpdateConsignmentNumber. The method only returns the SQL, and executing it is left to
    ''' the caller.
    ''' </summary>
    Public Shared Function GetSQL_ReserveConsignmentNumber(ByVal lConsignmentNumberID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try

            sSql = "  UPDATE TMS_CNRegister "
            sSql &= " SET StatusID = " & lStatusID

            sSql &= " WHERE ID = " & lConsignmentNumberID

        Catch ex As Exception

            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSql

    End Function

#Region "IGetDetails"
    ''' <summary>
    ''' This is the iGetDetails lookup for AdvancedTextBox. It finds a consignment number by ID or
    ''' by text and fills the ByRef ID, code and description, where code and description both
    ''' receive ConsignmentNumber. It returns True only when exactly one row matches.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSql As String = ""
            Dim dtsDataSet As DataSet

            ' Build the where clause depending on whether the search is by ID/Code/Description
            sSql = ""
            sSql &= " SELECT "
            sSql &= "  [ID] "
            sSql &= ", [ConsignmentNumber] "
            sSql &= " FROM [TMS_CNRegister] as [CnNumber]"

            ' For an ID based select use the ID to get the code and description
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' A search by ID ignores sSearch1 and sSearch2.
                sSql &= " WHERE [CnNumber].[ID] = " & lID
            Else
                ' Else it is a specific code or description text so do a search with a possible limiter on the department
                sSql &= " WHERE "
                ' Use the correct where clause for either a code or description
                Select Case eSearch
                    ' Code and Description searches both compare against ConsignmentNumber. They
                    ' differ only in which ByRef argument supplies the text.
                    Case AdvancedTextBox.eSearchField.Code
                        sSql &= " [ConsignmentNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode)


                    Case AdvancedTextBox.eSearchField.Description
                        sSql &= " [ConsignmentNumber] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' The optional filters are sSearch1 on SenderReceiverID and sSearch2 on StatusID.
                ' An empty string leaves a filter out, and both values pass through Str2SQL.
                If sSearch1 <> "" Then
                    sSql &= " AND SenderReceiverID = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
                End If
                If sSearch2 <> "" Then
                    sSql &= " AND StatusID = " & chlHandler.DatabaseObject.Str2SQL(sSearch2)
                End If
            End If

            dtsDataSet = chlHandler.DatabaseObject.GetDataSet(sSql)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException())
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' This SELECT has no TOP 1, so duplicate matches are detected. More than one
                    ' row returns False and leaves the ByRef values as they were.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' Move the details into the passed variables
                        sCode = dtsDataSet.Tables(0).Rows(0)("ConsignmentNumber").ToString
                        sDescription = dtsDataSet.Tables(0).Rows(0)("ConsignmentNumber").ToString
                        ' The ID is converted implicitly from the column value; any failure lands
                        ' in the catch below and the method returns False.
                        lID = dtsDataSet.Tables(0).Rows(0)("ID")

                        Return True
                    End If
            End Select
        Catch ex As Exception
            ' Errors here are reported with the Exclamation style rather than the handler's
            ' default, and execution then falls through to return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        ' Ended in a select case that did not return a value
        Return False
    End Function
#End Region

    ''' <summary>
    ''' This builds an empty DataView over an in-memory table with eight typed columns, covering the
    ''' number, sender/receiver code and name, status ID and description, and the linked IDs. No
    ''' rows are loaded here.
    ''' </summary>
    Public Shared Function InitialiseAutoConsignmentNumberDataView(ByVal typConnection As clsConnectionVars) As DataView
        ' The view is assigned before the Try, so a failure while building the table still returns
        ' a table-less DataView rather than Nothing.
        InitialiseAutoConsignmentNumberDataView = New DataView()

        Try
            Dim dtability As New DataTable("Table")
            ' add the fields to the datatable and the dataview
            dtability.Columns.Add(New DataColumn("ID", GetType(System.Int64)))
            dtability.Columns.Add(New DataColumn("ConsignmentNumber", GetType(System.String)))
            dtability.Columns.Add(New DataColumn("SenderReceiverCode", GetType(System.String)))
            dtability.Columns.Add(New DataColumn("SenderReceiver", GetType(System.String)))
            dtability.Columns.Add(New DataColumn("StatusID", GetType(System.Int64)))
            dtability.Columns.Add(New DataColumn("StatusDesc", GetType(System.String)))
            dtability.Columns.Add(New DataColumn("SenderReceiverID", GetType(System.Int64)))
            dtability.Columns.Add(New DataColumn("ConsignmentID", GetType(System.Int64)))

            ' The view wraps this DataTable, so rows later added to the view's Table appear in the
            ' view.
            InitialiseAutoConsignmentNumberDataView = New DataView(dtability)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

#End Region

End Class
