' Maps rows of the PurchaseRequestToOrder table to cls_PurchaseRequestToOrder objects and back.
' The GetSQL_ functions build SQL text by string concatenation, and Populate copies one DataSet
' row into an object. Get, Update, Insert and Delete run that SQL through
' typConnection.dbcConnector. Update and Insert write the header row and then its child lines,
' built by clsPurchaseRequestToOrderLine, inside one BeginTransaction/CommitTransaction pair and
' roll back on any failure. Errors go to typConnection.chlHandler.Err_Handler instead of being
' thrown, so a caller sees failure only as a False result or an object left at its defaults.
' GetDetails serves the iGetDetails lookup, where both code and description are the request
' number.
Imports AdvancedTextBox
Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Every member except GetDetails is Shared, so the class holds no state; GetDetails is an instance
''' method only because the interface requires it.
''' </summary>
Public Class clsPurchaseRequestToOrder
    Implements iGetDetails

#Region "Populate"

    ''' <summary>
    ''' Populates a typPurchaseRequestToOrder structure/object
    ''' </summary>
    ''' <param name="dtsDataset">Dataset that is either empty or filled</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <param name="lRow">Optional parameter for the row to be populated (defaults to 0)</param>
    ''' <returns>Data populated PurchaseRequestToOrder structure/object</returns>
    Public Shared Function Populate_PurchaseRequestToOrder( _
                            ByVal dtsDataset As System.Data.DataSet, _
                            ByVal typConnection As clsConnectionVars, _
                            Optional ByVal lRow As Long = 0) As cls_PurchaseRequestToOrder

        ' Created up front so the caller always gets an object back; when the dataset is empty or
        ' errors, it is returned with its default field values.
        Dim typPurchaseRequestToOrder As New cls_PurchaseRequestToOrder

        Try

            ' The row is read only for the False (not empty) result; a True result falls through
            ' and returns the blank object without reporting anything.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    ' An lRow beyond the row count throws here and is caught below, so the caller
                    ' again receives the blank object.
                    Dim typRow As System.Data.DataRow = dtsDataset.Tables(0).Rows(lRow)

                    ' Only LastUpdated is checked for DBNull. A null in any other column makes
                    ' CLng throw, the catch reports it, and the fields already assigned above that
                    ' column stay set on the returned object.
                    typPurchaseRequestToOrder.ID = CLng(typRow("ID"))
                    typPurchaseRequestToOrder.RequestToOrderNo = typRow("RequestToOrderNo").ToString()
                    typPurchaseRequestToOrder.SupplierID = CLng(typRow("SupplierID"))
                    typPurchaseRequestToOrder.RequestTypeID = CLng(typRow("RequestTypeID"))
                    typPurchaseRequestToOrder.WarehouseID = CLng(typRow("WarehouseID"))
                    typPurchaseRequestToOrder.PrincipalID = CLng(typRow("PrincipalID"))
                    typPurchaseRequestToOrder.UserID = CLng(typRow("UserID"))
                    If Not IsDBNull(typRow("LastUpdated")) Then
                        typPurchaseRequestToOrder.LastUpdated = CDate(typRow("LastUpdated"))
                    End If
                    typPurchaseRequestToOrder.ProductID = CLng(typRow("ProductID"))
                    typPurchaseRequestToOrder.ProductGroupID = CLng(typRow("ProductGroupID"))
                    typPurchaseRequestToOrder.ProductTypeID = CLng(typRow("ProductTypeID"))
                    typPurchaseRequestToOrder.ReportGroupID = CLng(typRow("ReportGroupID"))

                    ' The column names read here must match the SELECT list in
                    ' GetSQL_PurchaseRequestToOrder, or the lookup by name throws.
                    typRow = Nothing

                Case DBConnector.TrueFalseErrorType.Error
                    'Error has occurred
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached on success, on an empty dataset and after a caught error alike; the ID field
        ' staying at its default is the only way to tell these apart.
        Return typPurchaseRequestToOrder

    End Function

#End Region

#Region "Get SQL Functions"


    ''' <summary>
    ''' Generates sql to Insert the PurchaseRequestToOrder object
    ''' </summary>
    ''' <param name="typPurchaseRequestToOrder">PurchaseRequestToOrder object</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetSQL_Insert_PurchaseRequestToOrder( _
                    ByVal typPurchaseRequestToOrder As cls_PurchaseRequestToOrder, _
                    ByVal typConnection As clsConnectionVars) As String


        ' Starts empty so the Return below always has a string, even if the Try fails before the
        ' first assignment.
        Dim strSQL As String = ""

        Try
            ' This is a second reference to the same object, not a copy; setting it to Nothing
            ' later does not affect the caller's object.
            Dim typTmpPurchaseRequestToOrder As cls_PurchaseRequestToOrder = typPurchaseRequestToOrder

            ' The request number is produced inside the SQL batch itself rather than in .NET, so
            ' it is computed when the INSERT runs.
            strSQL = "DECLARE @OrderNo AS Nvarchar(20) "
            ' Whatever GenerateNumber returns is wrapped in parentheses and assigned to @OrderNo,
            ' so it must be a SQL expression or scalar subquery that yields one value fitting
            ' Nvarchar(20).
            strSQL &= " SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "PURCHASEREQUESTTOORDER") & ")"

            strSQL &= " INSERT INTO [PurchaseRequestToOrder] "
            strSQL &= " ( "
            ' The object's own RequestToOrderNo is never written; the column always receives
            ' @OrderNo from the batch.
            strSQL &= "  [RequestToOrderNo] "
            strSQL &= ", [SupplierID] "
            strSQL &= ", [RequestTypeID] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [PrincipalID] "
            strSQL &= ", [UserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [ProductGroupID] "
            strSQL &= ", [ProductTypeID] "
            strSQL &= ", [ReportGroupID] "
            strSQL &= " ) "
            strSQL &= " VALUES "
            strSQL &= " ( "
            strSQL &= "  @OrderNo "
            ' Long values are concatenated as plain digits, so a SupplierID of 7 gives ", 7". A
            ' field of 0 is written as 0, not NULL.
            strSQL &= ", " & typTmpPurchaseRequestToOrder.SupplierID
            strSQL &= ", " & typTmpPurchaseRequestToOrder.RequestTypeID
            strSQL &= ", " & typTmpPurchaseRequestToOrder.WarehouseID
            strSQL &= ", " & typTmpPurchaseRequestToOrder.PrincipalID
            strSQL &= ", " & typTmpPurchaseRequestToOrder.UserID
            ' LastUpdated comes from the server clock and ignores the object's LastUpdated value.
            strSQL &= ", getdate() "
            strSQL &= ", " & typTmpPurchaseRequestToOrder.ProductID
            strSQL &= ", " & typTmpPurchaseRequestToOrder.ProductGroupID
            strSQL &= ", " & typTmpPurchaseRequestToOrder.ProductTypeID
            strSQL &= ", " & typTmpPurchaseRequestToOrder.ReportGroupID
            strSQL &= " ) "

            typTmpPurchaseRequestToOrder = Nothing
        Catch ex As Exception
            ' On failure the caller still gets runnable SQL, a call to LogCriticalError with this
            ' method's name, rather than an empty string. The caller's ExecTransaction then runs
            ' that call in place of the INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Generates sql to update the PurchaseRequestToOrder object
    ''' </summary>
    ''' <param name="typPurchaseRequestToOrder">PurchaseRequestToOrder object</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetSQL_Update_PurchaseRequestToOrder( _
                    ByVal typPurchaseRequestToOrder As cls_PurchaseRequestToOrder, _
                    ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            Dim typTmpPurchaseRequestToOrder As cls_PurchaseRequestToOrder = typPurchaseRequestToOrder

            ' RequestToOrderNo is left out of the SET list, so a number assigned at insert never
            ' changes through this path.
            strSQL = " UPDATE [PurchaseRequestToOrder] "
            strSQL &= " SET "
            strSQL &= "  [SupplierID] = " & typTmpPurchaseRequestToOrder.SupplierID
            strSQL &= ", [RequestTypeID] = " & typTmpPurchaseRequestToOrder.RequestTypeID
            strSQL &= ", [WarehouseID] = " & typTmpPurchaseRequestToOrder.WarehouseID
            strSQL &= ", [PrincipalID] = " & typTmpPurchaseRequestToOrder.PrincipalID
            strSQL &= ", [UserID] = " & typTmpPurchaseRequestToOrder.UserID
            ' The timestamp is refreshed on every update, whatever the object's LastUpdated holds.
            strSQL &= ", [LastUpdated] = getdate() "
            strSQL &= ", [ProductID] = " & typTmpPurchaseRequestToOrder.ProductID
            strSQL &= ", [ProductGroupID] = " & typTmpPurchaseRequestToOrder.ProductGroupID
            strSQL &= ", [ProductTypeID] = " & typTmpPurchaseRequestToOrder.ProductTypeID
            strSQL &= ", [ReportGroupID] = " & typTmpPurchaseRequestToOrder.ReportGroupID
            strSQL &= " WHERE "
            strSQL &= " [ID] "
            strSQL &= " = "
            ' The WHERE targets only the object's ID. An ID of 0, as left by a failed Populate,
            ' gives "WHERE [ID] = 0", which the statement applies without error.
            strSQL &= typTmpPurchaseRequestToOrder.ID

            typTmpPurchaseRequestToOrder = Nothing
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Generates sql to delete the PurchaseRequestToOrder object
    ''' </summary>
    ''' <param name="lRequestToOrderID">PurchaseRequestToOrder ID</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetSQL_Delete_PurchaseRequestToOrder( _
                ByVal lRequestToOrderID As Long, _
                ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            ' For ID 42 this builds " DELETE [PurchaseRequestToOrder]  WHERE  [ID] = 42".
            strSQL = " DELETE [PurchaseRequestToOrder] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & lRequestToOrderID
        Catch ex As Exception
            ' The same fallback as the insert and update builders: on error it returns a
            ' LogCriticalError call instead of the DELETE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Generates sql to search the PurchaseRequestToOrder object
    ''' </summary>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <param name="sCondition">Where condition for the query</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetSQL_PurchaseRequestToOrder( _
                ByVal typConnection As clsConnectionVars, _
                    Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [RequestToOrderNo] "
            strSQL &= ", [SupplierID] "
            strSQL &= ", [RequestTypeID] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [PrincipalID] "
            strSQL &= ", [UserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [ProductGroupID] "
            strSQL &= ", [ProductTypeID] "
            strSQL &= ", [ReportGroupID] "
            ' sCondition is appended verbatim after the table name, so it must be empty or begin
            ' with its own keyword such as " WHERE ". An empty condition selects every row.
            strSQL &= " FROM [PurchaseRequestToOrder] " & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function


#End Region


#Region "Get"

    ''' <summary>
    ''' Gets the PurchaseRequestToOrder object from the database
    ''' </summary>
    ''' <param name="lRequestToOrderID">PurchaseRequestToOrder ID</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <returns>Populated PurchaseRequestToOrder object</returns>
    Public Shared Function GetPurchaseRequestToOrder( _
                    ByVal lRequestToOrderID As Long, _
                    ByVal typConnection As clsConnectionVars) As cls_PurchaseRequestToOrder

        ' This object is returned only if the call below throws; otherwise it is replaced by the
        ' result of the string overload.
        Dim typPurchaseRequestToOrder As New cls_PurchaseRequestToOrder

        Try
            ' Delegates to the string overload with a built clause, e.g. ID 42 becomes " WHERE
            ' [ID] = 42".
            typPurchaseRequestToOrder = GetPurchaseRequestToOrder(" WHERE [ID] = " & lRequestToOrderID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typPurchaseRequestToOrder

    End Function

    ''' <summary>
    ''' Gets the PurchaseRequestToOrder object from the database
    ''' </summary>
    ''' <param name="sSearchClause">Search conditions</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <returns>Populated PurchaseRequestToOrder object</returns>
    Public Shared Function GetPurchaseRequestToOrder( _
                        ByVal sSearchClause As String, _
                        ByVal typConnection As clsConnectionVars) As cls_PurchaseRequestToOrder

        Dim typPurchaseRequestToOrder As New cls_PurchaseRequestToOrder

        Try

            Dim strSQL As String = ""

            ' The clause goes straight into the SELECT, so any filter the caller passes runs as
            ' written.
            strSQL = GetSQL_PurchaseRequestToOrder(typConnection, sSearchClause)

            ' Populate is called without lRow, so only the first row is used even when the clause
            ' matches several rows. No match yields a blank object.
            typPurchaseRequestToOrder = Populate_PurchaseRequestToOrder(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Returns a blank object if the dataset is empty or reading it fails.
        Return typPurchaseRequestToOrder

    End Function

#End Region

#Region "Update, Insert & Delete"

#Region "Update"


    ''' <summary>
    ''' Updates the PurchaseRequestToOrder object in the database
    ''' </summary>
    ''' <param name="typPurchaseRequestToOrder">PurchaseRequestToOrder object</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <returns>Success/Failure</returns>
    Public Shared Function UpdatePurchaseRequestToOrder( _
                        ByVal typPurchaseRequestToOrder As cls_PurchaseRequestToOrder, _
                        ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False unless every step below succeeds, and is also the value returned if an
        ' exception is caught.
        Dim blnSuccessful As Boolean = False

        Try

            Dim strSQL As String = ""

            ' The transaction is opened before the SQL is built, so a failure anywhere after this
            ' point must reach a RollbackTransaction below.
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_PurchaseRequestToOrder(typPurchaseRequestToOrder, typConnection)

            blnSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnSuccessful Then

                'Delete all the lines for this request, then insert them again
                strSQL = clsPurchaseRequestToOrderLine.GetSQL_Delete_PurchaseRequestToOrderLine(typPurchaseRequestToOrder.ID, typConnection)

                blnSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

                If blnSuccessful Then

                    ' A RequestToOrderLines array that is Nothing throws here and is handled by
                    ' the catch's rollback. An empty array inserts no lines, so the commit leaves
                    ' the request with none.
                    For iCntr As Integer = 0 To typPurchaseRequestToOrder.RequestToOrderLines.Length - 1

                        ' Each line is stamped with the parent ID before its SQL is built, so
                        ' lines loaded under another request are moved to this one.
                        typPurchaseRequestToOrder.RequestToOrderLines(iCntr).RequestToOrderID = typPurchaseRequestToOrder.ID

                        strSQL = clsPurchaseRequestToOrderLine.GetSQL_Insert_PurchaseRequestToOrderLine(typPurchaseRequestToOrder.RequestToOrderLines(iCntr), typConnection)

                        blnSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

                        ' The first failed line stops the loop, and the False result carries
                        ' through to the rollback below.
                        If Not blnSuccessful Then
                            Exit For
                        End If

                    Next

                End If

            End If

            If blnSuccessful Then
                ' The commit's own result is kept, so a failed commit still takes the rollback and
                ' error-report path.
                blnSuccessful = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                ' Failures from ExecTransaction and CommitTransaction are reported with the
                ' connector's stored exception, not a .NET exception.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccessful

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts the PurchaseRequestToOrder object in the database
    ''' </summary>
    ''' <param name="typPurchaseRequestToOrder">PurchaseRequestToOrder object</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <returns>Success/Failure</returns>
    Public Shared Function InsertPurchaseRequestToOrder( _
                        ByRef typPurchaseRequestToOrder As cls_PurchaseRequestToOrder, _
                        ByVal typConnection As clsConnectionVars) As Boolean

        ' Unlike the update, this method builds the header SQL before opening the transaction.
        Dim blnSuccessful As Boolean = False

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_PurchaseRequestToOrder(typPurchaseRequestToOrder, typConnection)

            typConnection.dbcConnector.BeginTransaction()

            blnSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The new ID is read from Identity and written to the caller's object (the parameter
            ' is ByRef) before success is checked, so the object's ID changes even when the insert
            ' failed.
            typPurchaseRequestToOrder.ID = typConnection.dbcConnector.Identity()

            If blnSuccessful Then

                'Insert purchase request to order lines
                For iCntr As Integer = 0 To typPurchaseRequestToOrder.RequestToOrderLines.Length - 1

                    ' Each child line takes the new header ID, which is how the lines link to the
                    ' inserted request.
                    typPurchaseRequestToOrder.RequestToOrderLines(iCntr).RequestToOrderID = typPurchaseRequestToOrder.ID

                    strSQL = clsPurchaseRequestToOrderLine.GetSQL_Insert_PurchaseRequestToOrderLine(typPurchaseRequestToOrder.RequestToOrderLines(iCntr), typConnection)

                    blnSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

                    ' As in the update, the first failed line ends the loop and the whole insert,
                    ' header included, is rolled back.
                    If Not blnSuccessful Then
                        Exit For
                    End If


                Next

            End If


            If blnSuccessful Then
                ' A False commit result falls through to the rollback and error report below.
                blnSuccessful = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception at any step, including a RequestToOrderLines array that is Nothing,
            ' rolls back the header insert too.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccessful

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes the PurchaseRequestToOrder object from the database
    ''' </summary>
    ''' <param name="lRequestToOrderID">PurchaseRequestToOrder ID</param>
    ''' <param name="typConnection">Connection variables object</param>
    ''' <param name="bWithinTransaction">Indicates whether this call is supposed to be part of a transaction</param>
    ''' <returns>Success/Failure</returns>
    Public Shared Function DeletePurchaseRequestToOrder( _
                        ByVal lRequestToOrderID As Long, _
                        ByVal typConnection As clsConnectionVars, _
                        Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        Dim blnSuccessful As Boolean = False

        Try

            ' The line delete and the header delete are joined into one batch, lines first, so no
            ' child line is left pointing at a removed header.
            Dim strSQL As String = ""

            strSQL &= clsPurchaseRequestToOrderLine.GetSQL_Delete_PurchaseRequestToOrderLine(lRequestToOrderID, typConnection)

            strSQL &= GetSQL_Delete_PurchaseRequestToOrder(lRequestToOrderID, typConnection)

            ' With bWithinTransaction True, the batch runs through ExecTransaction in a
            ' transaction the caller has already begun and must commit or roll back itself.
            If bWithinTransaction Then
                blnSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                ' Otherwise CompleteTransaction receives the batch and its result becomes this
                ' method's return value.
                blnSuccessful = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If

        Catch ex As Exception

            ' The returned flag stays False after an exception; no rollback is attempted here.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnSuccessful

    End Function

#End Region

#End Region

#Region "iGetDetails Implementation"

    ''' <summary>
    ''' lID, sCode and sDescription are ByRef: one is read as the search key, and all three are
    ''' written back only when exactly one row is found. The database is reached through
    ''' chlHandler.DatabaseObject rather than a clsConnectionVars object.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try

            Dim sSQL As String = ""

            ' For code and description searches the query is wrapped in a derived table, so the
            ' outer WHERE can filter on the Code and Description aliases.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' TOP 2 is enough to tell a unique match from an ambiguous one without reading
                ' every matching row.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [PurchaseRequestToOrder].[ID] "
            ' Code and Description are both the request number, so a search on either field
            ' compares the same column.
            sSQL &= " , RequestToOrderNo As [Code] "
            sSQL &= " , RequestToOrderNo As [Description] "
            sSQL &= " FROM [PurchaseRequestToOrder] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' The ID search needs no wrapper and no TOP, since ID is matched directly.
                sSQL &= " WHERE [PurchaseRequestToOrder].[ID] = " & lID
            Else
                sSQL &= " ) As [PurchaseRequestToOrder] "
                sSQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' The search text passes through Str2SQL before it is joined into the SQL.
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                End Select

            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error is reported and treated as not found.
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False

                    ' Two rows means the code or description is not unique, so the lookup fails
                    ' and the ByRef parameters stay unchanged.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' The fields are assigned as Object values and converted implicitly to String
                    ' and Long.
                    sCode = dtsDataset.Tables(0).Rows(0)("Code")
                    sDescription = dtsDataset.Tables(0).Rows(0)("Description")
                    lID = dtsDataset.Tables(0).Rows(0)("ID")

                    Return True
            End Select

        Catch ex As Exception

            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Reached after a caught exception, and also when the Select Case above matches none of
        ' its branches.
        Return False

    End Function

#End Region

End Class
