''' <summary>
''' Reads and writes rows of the POSParkedSalesOrder table through the connector held in a
''' clsConnectionVars, and reports failures through its chlHandler. GetSQL_POSParkedSalesOrder
''' builds one SELECT joined to Employee and SalesOrder. The lookup, list and existence methods
''' extend that SELECT with a WHERE clause, and Populate_POSParkedSalesOrderList turns the result
''' into cls_POSParkedSalesOrder objects. Insert, update and delete each build their statement with
''' the matching GetSQL_ builder, then run it inside a transaction that is committed or rolled back
''' before they return. Every member is Shared, and no state is kept between calls.
''' </summary>
Public Class clsPOSParkedSalesOrder

    ''' <summary>
    ''' Turns the table at index iRow of the dataset (the first by default) into objects, one per
    ''' row, in row order. An Error from DatasetIsEmpty is reported and gives an empty list. An
    ''' empty dataset gives an empty list with no report. The column names read here are the ones
    ''' GetSQL_POSParkedSalesOrder produces, including its EmployeeName and SalesOrderNo aliases, so
    ''' a dataset from another query must carry the same names.
    ''' </summary>
    Public Shared Function Populate_POSParkedSalesOrderList(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_POSParkedSalesOrder)

        Populate_POSParkedSalesOrderList = New List(Of cls_POSParkedSalesOrder)

        Try

            Dim typDBConnectorError As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If Not typDBConnectorError = DBConnector.TrueFalseErrorType.Error Then

                If typDBConnectorError = DBConnector.TrueFalseErrorType.False Then

                    For Each drDataRow As Data.DataRow In dtsDataset.Tables(iRow).Rows

                        Dim typPOSParkedSalesOrder As New cls_POSParkedSalesOrder()

                        ' Only MachineName (through ToString, which turns a null into an empty
                        ' string) and ParkedDateTime are guarded against DBNull. If any other
                        ' conversion throws, the catch reports it, and the objects already added
                        ' are still returned.
                        typPOSParkedSalesOrder.ID = drDataRow.Item("ID")
                        typPOSParkedSalesOrder.MachineName = drDataRow.Item("MachineName").ToString
                        typPOSParkedSalesOrder.EmployeeID = drDataRow.Item("EmployeeID")
                        typPOSParkedSalesOrder.EmployeeName = drDataRow.Item("EmployeeName")
                        typPOSParkedSalesOrder.SalesOrderID = drDataRow.Item("SalesOrderID")
                        typPOSParkedSalesOrder.SalesOrderNo = drDataRow.Item("SalesOrderNo")
                        ' A null ParkedDateTime leaves the object's default value in place instead
                        ' of failing the conversion.
                        If Not IsDBNull(drDataRow.Item("ParkedDateTime")) Then
                            typPOSParkedSalesOrder.ParkedDateTime = drDataRow.Item("ParkedDateTime")
                        End If


                        Populate_POSParkedSalesOrderList.Add(typPOSParkedSalesOrder)
                    Next

                End If

            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_POSParkedSalesOrder in its own transaction. The result is
    ''' False if execution fails; otherwise it is the commit's result.
    ''' </summary>
    Public Shared Function UpdatePOSParkedSalesOrder(typPOSParkedSalesOrder As cls_POSParkedSalesOrder, typConnection As clsConnectionVars) As Boolean
        UpdatePOSParkedSalesOrder = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_POSParkedSalesOrder(typPOSParkedSalesOrder, typConnection)
            UpdatePOSParkedSalesOrder = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit is tried only after a successful execution, and its result replaces the
            ' flag, so a failed commit also goes to the rollback-and-report branch.
            If UpdatePOSParkedSalesOrder Then
                UpdatePOSParkedSalesOrder = typConnection.dbcConnector.CommitTransaction
            End If

            If Not UpdatePOSParkedSalesOrder Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same execute, commit-or-rollback and report sequence as the update, using
    ''' GetSQL_Insert_POSParkedSalesOrder. The object's ID is neither written nor filled in from the
    ''' database.
    ''' </summary>
    Public Shared Function InsertPOSParkedSalesOrder(typPOSParkedSalesOrder As cls_POSParkedSalesOrder, typConnection As clsConnectionVars) As Boolean
        InsertPOSParkedSalesOrder = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_POSParkedSalesOrder(typPOSParkedSalesOrder, typConnection)
            InsertPOSParkedSalesOrder = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertPOSParkedSalesOrder Then
                InsertPOSParkedSalesOrder = typConnection.dbcConnector.CommitTransaction
            End If

            If Not InsertPOSParkedSalesOrder Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After the report, the connector's stored error is cleared, so a later
                ' GetErrorException call no longer returns this failure.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Removes the row whose ID matches the object's ID, using the same transaction and report
    ''' sequence as the insert. No other field of the object is used.
    ''' </summary>
    Public Shared Function DeletePOSParkedSalesOrder(typPOSParkedSalesOrder As cls_POSParkedSalesOrder, typConnection As clsConnectionVars) As Boolean
        DeletePOSParkedSalesOrder = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Delete_POSParkedSalesOrder(typPOSParkedSalesOrder, typConnection)
            DeletePOSParkedSalesOrder = typConnection.dbcConnector.ExecTransaction(sSQL)

            If DeletePOSParkedSalesOrder Then
                DeletePOSParkedSalesOrder = typConnection.dbcConnector.CommitTransaction
            End If

            If Not DeletePOSParkedSalesOrder Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string, after a report, when MachineName is empty. Otherwise MachineName
    ''' goes through Str2SQL and the date through Date2SQL, while EmployeeID and SalesOrderID are
    ''' concatenated as they stand. For example, TILL1, 5 and 12 give INSERT INTO
    ''' [POSParkedSalesOrder] ( [MachineName], [EmployeeID], [SalesOrderID], [ParkedDateTime] )
    ''' VALUES ( Str2SQL(TILL1), 5, 12, Date2SQL(date) ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSParkedSalesOrder(typPOSParkedSalesOrder As cls_POSParkedSalesOrder, typConnection As clsConnectionVars) As String
        GetSQL_Insert_POSParkedSalesOrder = ""

        Try

            With typPOSParkedSalesOrder

                If .MachineName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[MachineName] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Insert_POSParkedSalesOrder
                End If

                GetSQL_Insert_POSParkedSalesOrder = " INSERT INTO [POSParkedSalesOrder] "
                GetSQL_Insert_POSParkedSalesOrder &= " ( "
                GetSQL_Insert_POSParkedSalesOrder &= "  [MachineName] "
                GetSQL_Insert_POSParkedSalesOrder &= ", [EmployeeID] "
                GetSQL_Insert_POSParkedSalesOrder &= ", [SalesOrderID] "
                GetSQL_Insert_POSParkedSalesOrder &= ", [ParkedDateTime] "
                GetSQL_Insert_POSParkedSalesOrder &= " ) "
                GetSQL_Insert_POSParkedSalesOrder &= " VALUES " : GetSQL_Insert_POSParkedSalesOrder &= " ( "
                GetSQL_Insert_POSParkedSalesOrder &= "  " & typConnection.dbcConnector.Str2SQL(.MachineName)
                GetSQL_Insert_POSParkedSalesOrder &= ", " & .EmployeeID
                GetSQL_Insert_POSParkedSalesOrder &= ", " & .SalesOrderID
                GetSQL_Insert_POSParkedSalesOrder &= ", " & typConnection.dbcConnector.Date2SQL(.ParkedDateTime)
                GetSQL_Insert_POSParkedSalesOrder &= " ) "
            End With

        Catch ex As Exception
            ' If an exception occurs, the text becomes a call to LogCriticalError with this
            ' method's name, so a caller that executes the result runs that call instead of a
            ' partial statement.
            GetSQL_Insert_POSParkedSalesOrder = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites all four stored columns of the row with a matching ID. It applies the same
    ''' MachineName check and value formatting as the insert builder, so ID 7 ends the statement
    ''' with WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSParkedSalesOrder(typPOSParkedSalesOrder As cls_POSParkedSalesOrder, typConnection As clsConnectionVars) As String
        GetSQL_Update_POSParkedSalesOrder = ""

        Try

            With typPOSParkedSalesOrder

                If .MachineName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[MachineName] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Update_POSParkedSalesOrder
                End If

                GetSQL_Update_POSParkedSalesOrder = " UPDATE [POSParkedSalesOrder] "
                GetSQL_Update_POSParkedSalesOrder &= " SET "
                GetSQL_Update_POSParkedSalesOrder &= "  [MachineName] = " & typConnection.dbcConnector.Str2SQL(.MachineName)
                GetSQL_Update_POSParkedSalesOrder &= ", [EmployeeID] = " & .EmployeeID
                GetSQL_Update_POSParkedSalesOrder &= ", [SalesOrderID] = " & .SalesOrderID
                GetSQL_Update_POSParkedSalesOrder &= ", [ParkedDateTime] = " & typConnection.dbcConnector.Date2SQL(.ParkedDateTime)
                GetSQL_Update_POSParkedSalesOrder &= " WHERE "
                GetSQL_Update_POSParkedSalesOrder &= " [ID] "
                GetSQL_Update_POSParkedSalesOrder &= " = "
                GetSQL_Update_POSParkedSalesOrder &= .ID
            End With

        Catch ex As Exception
            GetSQL_Update_POSParkedSalesOrder = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Needs only the ID and validates nothing, so ID 7 yields DELETE [POSParkedSalesOrder] WHERE
    ''' [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSParkedSalesOrder(typPOSParkedSalesOrder As cls_POSParkedSalesOrder, typConnection As clsConnectionVars) As String
        GetSQL_Delete_POSParkedSalesOrder = ""

        Try
            GetSQL_Delete_POSParkedSalesOrder = " DELETE [POSParkedSalesOrder] "
            GetSQL_Delete_POSParkedSalesOrder &= " WHERE "
            GetSQL_Delete_POSParkedSalesOrder &= " [ID] = " & typPOSParkedSalesOrder.ID

        Catch ex As Exception
            GetSQL_Delete_POSParkedSalesOrder = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the SELECT shared by every read method. It returns the employee's Name as
    ''' EmployeeName and the sales order's OrderNo as SalesOrderNo. sCondition is appended as raw
    ''' text right after the joins, so it must start with a space and its own keyword, and it may
    ''' use the aliases ppso, e and so, as in " WHERE [ppso].[ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_POSParkedSalesOrder(ByVal typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_POSParkedSalesOrder = ""

        Try
            GetSQL_POSParkedSalesOrder = " SELECT "
            GetSQL_POSParkedSalesOrder &= "  [ppso].[ID] "
            GetSQL_POSParkedSalesOrder &= ", [ppso].[MachineName] "
            GetSQL_POSParkedSalesOrder &= ", [ppso].[EmployeeID] "
            GetSQL_POSParkedSalesOrder &= ", [e].[Name] AS [EmployeeName] "
            GetSQL_POSParkedSalesOrder &= ", [ppso].[SalesOrderID] "
            GetSQL_POSParkedSalesOrder &= ", [so].[OrderNo] AS [SalesOrderNo] "
            GetSQL_POSParkedSalesOrder &= ", [ppso].[ParkedDateTime] "
            GetSQL_POSParkedSalesOrder &= " FROM [POSParkedSalesOrder] [ppso] "
            ' These inner joins drop any parked row whose EmployeeID or SalesOrderID has no
            ' matching row. Such a row is never returned by the read methods or counted by
            ' IsExist_POSParkedSalesOrder.
            GetSQL_POSParkedSalesOrder &= " INNER JOIN [Employee] [e] on [e].[ID] = [ppso].[EmployeeID]"
            GetSQL_POSParkedSalesOrder &= " INNER JOIN [SalesOrder] [so] on [so].[ID] = [ppso].[SalesOrderID]"
            GetSQL_POSParkedSalesOrder &= sCondition


        Catch ex As Exception
            GetSQL_POSParkedSalesOrder = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Passing a Long selects this overload, which hands the string overload a WHERE on the ppso
    ''' alias; for example, 7 becomes " WHERE [ppso].[ID] = 7".
    ''' </summary>
    Public Shared Function GetPOSParkedSalesOrder(ByVal lPOSParkedSalesOrderID As Long, typConnection As clsConnectionVars) As cls_POSParkedSalesOrder
        GetPOSParkedSalesOrder = New cls_POSParkedSalesOrder

        Try
            GetPOSParkedSalesOrder = GetPOSParkedSalesOrder(" WHERE [ppso].[ID] = " & lPOSParkedSalesOrderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first object read for the condition and ignores any further rows. If nothing
    ''' matches or the dataset reports an error, it returns a new empty object. If an exception is
    ''' caught, the function ends without a Return and yields Nothing.
    ''' </summary>
    Public Shared Function GetPOSParkedSalesOrder(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_POSParkedSalesOrder
        Dim lstPOSParkedSalesOrder As New List(Of cls_POSParkedSalesOrder)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSParkedSalesOrder(typConnection, sSearchClause)
            lstPOSParkedSalesOrder = Populate_POSParkedSalesOrderList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstPOSParkedSalesOrder.Count > 0 Then
                Return lstPOSParkedSalesOrder.Item(0)
            End If

            Return New cls_POSParkedSalesOrder

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' If an exception is caught here, the empty list created at the start is what comes back.
    ''' </summary>
    Public Shared Function GetPOSParkedSalesOrderList(ByVal sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_POSParkedSalesOrder)
        GetPOSParkedSalesOrderList = New List(Of cls_POSParkedSalesOrder)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSParkedSalesOrder(typConnection, sSearchClause)
            GetPOSParkedSalesOrderList = Populate_POSParkedSalesOrderList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' True when a parked row other than the one with ID lExceptID has MachineName equal to sCode.
    ''' For example, while editing row 7, pass 7 so that row's own name is not counted. A dataset
    ''' error or an exception is reported and gives False.
    ''' </summary>
    Public Shared Function IsExist_POSParkedSalesOrder(ByVal sCode As String, typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        IsExist_POSParkedSalesOrder = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSParkedSalesOrder(typConnection, " WHERE [ppso].[MachineName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ppso].[ID] <> " & lExceptID)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty answers False when rows were found, which is why False maps to True
            ' here.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return IsExist_POSParkedSalesOrder
    End Function

End Class
