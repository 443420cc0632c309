' Maps rows of the CustomerOrderPackage table, which links a customer order to WMS_Package rows,
' to and from cls_CustomerOrderPackage objects using SQL text built by string concatenation. The
' GetSQL_ builders only return statements, while Insert, Update and Save pass that text to the
' dbcConnector of the supplied clsConnectionVars, and every caught error goes to its chlHandler.
' SaveCustomerOrderPackages depends on a fixed order: GetSQL_RollbackPackages first releases and
' deletes the order's existing links, then each package line is inserted again and its package
' flagged as reserved or despatched. GetCustomerOrderPackage reads the links back, building one
' object per row through Populate_CustomerOrderPackage.
Imports DBConnector
Imports CentralHandlerLibrary
Imports Pricing

Public Class clsCustomerOrderPackage

    ''' <summary>
    ''' Copies row lRow (the first row by default) of the dataset's first table into a new object.
    ''' When DatasetIsEmpty reports True, the blank object comes back with no error raised. When it
    ''' reports Error, or when the row or a column is missing, the handler is called and the object
    ''' is still returned with whatever fields were set before the failure.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderPackage(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CustomerOrderPackage
        Dim typCustomerOrderPackage As New cls_CustomerOrderPackage
        Try
            ' DatasetIsEmpty has three outcomes: False means rows exist, True means there are
            ' none, and Error means the check itself failed.
            Dim typResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typResult <> TrueFalseErrorType.Error Then
                If typResult = TrueFalseErrorType.False Then
                    'Populate package business object
                    With dtsDataset.Tables(0).Rows(lRow)
                        typCustomerOrderPackage.ID = .Item("ID")
                        typCustomerOrderPackage.CustomerOrderID = .Item("CustomerOrderID")
                        typCustomerOrderPackage.PackageID = .Item("PackageID")
                        typCustomerOrderPackage.CreatedAfterDespatch = .Item("CreatedAfterDespatch")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderPackage
    End Function

    Public Shared Function UpdateCustomerOrderPackage(ByVal typCustomerOrderPackage As cls_CustomerOrderPackage, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolResult As Boolean = False
        'Tries to update CustomerOrderPackage
        Try
            'Generate update SQL script
            Dim sSQL As String = ""
            ' If the builder caught an exception, sSQL holds the EXEC LogCriticalError call
            ' instead, and that is the statement executed below.
            sSQL = clsCustomerOrderPackage.GetSQL_Update_CustomerOrderPackage(typCustomerOrderPackage, typConnection)
            'Execute SQL to update CustomerOrderPackage
            bolResult = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False result from ExecSQL is reported using the connector's stored exception, and
            ' the method still returns False to its caller.
            If bolResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolResult
    End Function

    Public Shared Function InsertCustomerOrderPackage(ByVal typCustomerOrderPackage As cls_CustomerOrderPackage, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolResult As Boolean = False
        'Tries to insert CustomerOrderPackage
        Try
            'Generate insert SQL script
            Dim sSQL As String = ""
            ' As in the update, a builder failure means the LogCriticalError call is what gets
            ' executed.
            sSQL = clsCustomerOrderPackage.GetSQL_Insert_CustomerOrderPackage(typCustomerOrderPackage, typConnection)
            'Execute SQL to insert CustomerOrderPackage
            bolResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bolResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolResult
    End Function

    ''' <summary>
    ''' Builds a single-row INSERT that leaves ID out of the column list, so the new row's ID is
    ''' left to the database. Each value is appended in its string form without quotes; for example,
    ''' CustomerOrderID 15 and PackageID 7 give "VALUES (  15, 7," followed by CreatedAfterDespatch.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CustomerOrderPackage(ByVal typCustomerOrderPackage As cls_CustomerOrderPackage, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_CustomerOrderPackage = ""
        Try
            With typCustomerOrderPackage

                GetSQL_Insert_CustomerOrderPackage = " INSERT INTO [CustomerOrderPackage] "
                GetSQL_Insert_CustomerOrderPackage += " ( "
                GetSQL_Insert_CustomerOrderPackage += "  [CustomerOrderID] "
                GetSQL_Insert_CustomerOrderPackage += ", [PackageID] "
                GetSQL_Insert_CustomerOrderPackage += ", [CreatedAfterDespatch] "
                GetSQL_Insert_CustomerOrderPackage += " ) "
                GetSQL_Insert_CustomerOrderPackage += " VALUES "
                GetSQL_Insert_CustomerOrderPackage += " ( "
                GetSQL_Insert_CustomerOrderPackage += "  " & .CustomerOrderID
                GetSQL_Insert_CustomerOrderPackage += ", " & .PackageID
                GetSQL_Insert_CustomerOrderPackage += ", " & .CreatedAfterDespatch
                GetSQL_Insert_CustomerOrderPackage += " ) "


            End With
        Catch ex As Exception
            ' On failure the result becomes a call to the LogCriticalError procedure that names
            ' this method, so callers that execute the text run that call rather than a partly
            ' built statement.
            GetSQL_Insert_CustomerOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites all three data columns of the row whose ID equals the object's ID. The ID itself
    ''' appears only in the WHERE clause.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderPackage(ByVal typCustomerOrderPackage As cls_CustomerOrderPackage, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_CustomerOrderPackage = ""
        Try
            With typCustomerOrderPackage
                GetSQL_Update_CustomerOrderPackage = " UPDATE [CustomerOrderPackage] "
                GetSQL_Update_CustomerOrderPackage += " SET "
                GetSQL_Update_CustomerOrderPackage += "  [CustomerOrderID] = " & .CustomerOrderID
                GetSQL_Update_CustomerOrderPackage += ", [PackageID] = " & .PackageID
                GetSQL_Update_CustomerOrderPackage += ", [CreatedAfterDespatch] = " & .CreatedAfterDespatch
                GetSQL_Update_CustomerOrderPackage += " WHERE "
                GetSQL_Update_CustomerOrderPackage += " [ID] "
                GetSQL_Update_CustomerOrderPackage += " = "
                GetSQL_Update_CustomerOrderPackage &= .ID

            End With
        Catch ex As Exception
            GetSQL_Update_CustomerOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_CustomerOrderPackage(ByVal typCustomerOrderPackage As cls_CustomerOrderPackage, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_CustomerOrderPackage = ""
        Try
            ' T-SQL accepts DELETE without FROM, and only the row that matches the object's ID is
            ' targeted.
            GetSQL_Delete_CustomerOrderPackage = " DELETE [CustomerOrderPackage] "
            GetSQL_Delete_CustomerOrderPackage += " WHERE "
            GetSQL_Delete_CustomerOrderPackage += " [ID] = " & typCustomerOrderPackage.ID

        Catch ex As Exception
            GetSQL_Delete_CustomerOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the four-column SELECT with sCondition appended verbatim, so the condition must
    ''' carry its own leading space and keyword, e.g. " WHERE CustomerOrderID = 42". An empty
    ''' condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderPackage(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_CustomerOrderPackage = ""
        Try
            GetSQL_CustomerOrderPackage = " SELECT "
            GetSQL_CustomerOrderPackage += "  [ID] "
            GetSQL_CustomerOrderPackage += ", [CustomerOrderID] "
            GetSQL_CustomerOrderPackage += ", [PackageID] "
            GetSQL_CustomerOrderPackage += ", [CreatedAfterDespatch] "
            GetSQL_CustomerOrderPackage += " FROM [CustomerOrderPackage] "
            GetSQL_CustomerOrderPackage += sCondition
        Catch ex As Exception
            GetSQL_CustomerOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a two-statement batch, with the statements separated by line breaks, that undoes the
    ''' current package links of one order.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPackages(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_RollbackPackages = ""
        Try

            '*********************************************
            'Set the packages to not reserved
            GetSQL_RollbackPackages = " UPDATE WMS_Package SET IsReserved = 0 " _
                                     & vbNewLine
            GetSQL_RollbackPackages += " FROM WMS_Package " _
                                     & vbNewLine
            GetSQL_RollbackPackages += " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID " _
                                     & vbNewLine
            GetSQL_RollbackPackages += " WHERE CustomerOrderPackage.CustomerOrderID = " & lCustomerOrderID & vbNewLine
            '*********************************************

            'Delete all existing rows for the customer order
            GetSQL_RollbackPackages += " DELETE FROM CustomerOrderPackage WHERE CustomerOrderID = " & lCustomerOrderID & vbNewLine


        Catch ex As Exception
            GetSQL_RollbackPackages = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the order's package links with its PackageLines and flags each linked package.
    ''' Returns True when every statement succeeds, including when there are no lines, and False on
    ''' the first failed statement or on an exception. Statements that already ran before a failure
    ''' are not undone by this method.
    ''' </summary>
    Public Shared Function SaveCustomerOrderPackages(ByVal typCustomerOrder As cls_CustomerOrder, ByVal bDespatch As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            'If user updating the details of the order header without despatching, just leave it
            If typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Despatched, typConnection) AndAlso bDespatch = False Then
                Return True
            End If

            Dim sSQL As String = ""

            'Clear out all the lines for the customer order
            sSQL = GetSQL_RollbackPackages(typCustomerOrder.ID, typConnection)
            ' If the rollback batch fails, the loop is skipped and the False result is returned at
            ' the end.
            Dim bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = True Then

                'Start update process
                For idx As Integer = 0 To typCustomerOrder.PackageLines.Count - 1
                    ' Each line is stamped with the order's ID before its INSERT is built, because
                    ' the insert text takes CustomerOrderID from the line.
                    typCustomerOrder.PackageLines(idx).CustomerOrderID = typCustomerOrder.ID

                    sSQL = clsCustomerOrderPackage.GetSQL_Insert_CustomerOrderPackage(typCustomerOrder.PackageLines(idx), typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then
                        Return False
                    Else
                        ' The connector's Identity value after the insert is stored as the line's
                        ' ID, which keeps the in-memory lines matched to their new rows.
                        typCustomerOrder.PackageLines(idx).ID = typConnection.dbcConnector.Identity

                        ' Despatching sets IsDespatched, the current server time and the handler's
                        ' UserID. Otherwise the package is only marked reserved. In both cases the
                        ' package row is chosen by the line's PackageID.
                        If bDespatch Then
                            sSQL = "UPDATE WMS_Package "
                            sSQL += " SET IsDespatched = " & 1
                            sSQL += ", DateDespatched = GETDATE() "
                            sSQL += ", DespatchedByID = " & typConnection.chlHandler.UserID
                            sSQL += " WHERE ID = " & typCustomerOrder.PackageLines(idx).PackageID
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        Else
                            sSQL = "UPDATE WMS_Package "
                            sSQL += " SET IsReserved = " & 1
                            sSQL += " WHERE ID = " & typCustomerOrder.PackageLines(idx).PackageID
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If
                        If bResult = False Then
                            Return False
                        End If
                    End If

                Next

            End If

            ' Reaching this point means either the rollback failed or every line succeeded, so
            ' bResult holds False or True respectively.
            Return bResult

        Catch ex As Exception
            ' Any exception, including one from the status lookup, is reported and turned into a
            ' False result.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Always returns a list and never Nothing: it starts empty and stays empty when the order has
    ''' no links, when the query reports an error, or when an exception occurs.
    ''' </summary>
    Public Shared Function GetCustomerOrderPackage(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_CustomerOrderPackage)
        GetCustomerOrderPackage = New List(Of cls_CustomerOrderPackage)
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim typCustomerOrderPackage As New List(Of cls_CustomerOrderPackage)

            'Get the CustomerOrderPackage
            sSQL = GetSQL_CustomerOrderPackage(typConnection, " WHERE CustomerOrderID = " & lCustomerOrderID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            'Check the returned dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False 'The dataset is not empty
                    'Gets all the returned packages
                    For idx As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' The whole dataset is passed along with the row index, so
                        ' Populate_CustomerOrderPackage repeats the emptiness check for each row
                        ' before reading row idx.
                        typCustomerOrderPackage.Add(Populate_CustomerOrderPackage(dtsDataset, typConnection, idx))
                    Next
                ' An Error result is reported here, while a True (empty) result falls through and
                ' leaves the list empty.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            'Finally, load up return parameter
            GetCustomerOrderPackage = typCustomerOrderPackage

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
