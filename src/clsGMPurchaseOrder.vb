''' <summary>
''' Every member is Shared and builds its SQL by concatenation. Errors go to Err_Handler, and each
''' method then returns its default instead of throwing.
''' </summary>
Public Class clsGMPurchaseOrder


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This Class is used to hide the Database Structure and provides
    ''' functions to update the database.
    ''' </summary>
    ''' -----------------------------------------------------------------------------


    ''' -----------------------------------------------------------------------------
    ''' Function	: Populate_GM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This is a function to populate a cls_GM_PurchaseOrder Object
    ''' </summary>
    ''' <param name="dtsDataset">
    ''' Struct (as XSD): Dataset containing record to be populated.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <param name="lRow">
    ''' Integer: Specifies row id of the dataset.
    ''' </param>
    ''' <remarks>
    ''' This is used to populate cls_GM_PurchaseOrder
    ''' <code>
    ''' Dim typGM_PurchaseOrder As New cls_GM_PurchaseOrder
    ''' typGM_PurchaseOrder = clsGMPurchaseOrder.Populate_GM_PurchaseOrder(typConnection.dbcConnector.GetDataSet("SELECT * FROM GM_PurchaseOrder"), typConnection)
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_GM_PurchaseOrder(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_GM_PurchaseOrder
        Dim typGM_PurchaseOrder As New cls_GM_PurchaseOrder
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the row at lRow is copied, and the default 0 takes the first row. An
                    ' index past the last row raises, is caught, and leaves the object blank.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typGM_PurchaseOrder.ID = .Item("ID")
                        typGM_PurchaseOrder.PurchaseOrderNo = .Item("PurchaseOrderNo").ToString
                        typGM_PurchaseOrder.SupplierCode = .Item("SupplierCode").ToString
                        typGM_PurchaseOrder.SupplierName = .Item("SupplierName").ToString
                        typGM_PurchaseOrder.ProductCode = .Item("ProductCode").ToString
                        typGM_PurchaseOrder.ProductDescription = .Item("ProductDescription").ToString
                        typGM_PurchaseOrder.QtyOrdered = .Item("QtyOrdered")
                        typGM_PurchaseOrder.QtyReceived = .Item("QtyReceived")
                        ' ID, the quantities and Processed are read without a DBNull check, so a
                        ' NULL in any of them raises, and the error handler then returns an object
                        ' that is only partly filled.
                        typGM_PurchaseOrder.Processed = .Item("Processed")
                        ' A NULL date leaves the object's own default in place.
                        If Not IsDBNull(.Item("ProcessedDate")) Then
                            typGM_PurchaseOrder.ProcessedDate = .Item("ProcessedDate")
                        End If
                        If Not IsDBNull(.Item("DownloadedDate")) Then
                            typGM_PurchaseOrder.DownloadedDate = .Item("DownloadedDate")
                        End If
                    End With
                ' An empty dataset returns the new, blank object.
                Case Else
                    ' do nothing
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return typGM_PurchaseOrder
    End Function


    ''' -----------------------------------------------------------------------------
    ''' Function	: UpdateGM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This Function updates the database for the passed cls_GM_PurchaseOrder object. 
    ''' </summary>
    ''' <param name="typGM_PurchaseOrder">
    ''' Object of cls_GM_PurchaseOrder class.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <param name="bWithinTxn">
    ''' Boolean: Pass True if call from other class create its own Txn.
    ''' </param>
    ''' <remarks>
    ''' This is used to update the Database for the GM_PurchaseOrder object.
    ''' <code>
    ''' Call clsGMPurchaseOrder.UpdateGM_PurchaseOrder(typGM_PurchaseOrder, typConnection)
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateGM_PurchaseOrder(ByVal typGM_PurchaseOrder As cls_GM_PurchaseOrder, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Returns True only when the statement ran and, outside a caller's transaction, was
        ' committed.
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_GM_PurchaseOrder(typGM_PurchaseOrder, typConnection)
            ' With bWithinTxn the caller has already begun the transaction and decides on commit
            ' or rollback. This method then only executes the statement.
            If bWithinTxn Then
                bResult = True
            Else
                bResult = typConnection.dbcConnector.BeginTransaction()
            End If
            ' Each step runs only if the one before it succeeded, so bResult is False from the
            ' first failure on.
            If bResult = True Then bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bWithinTxn = False Then
                If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()

                ' A failed begin, execute or commit is rolled back and reported with the
                ' connector's last error. When the caller owns the transaction, this is left to
                ' the caller.
                If bResult = False Then
                    Call typConnection.dbcConnector.RollbackTransaction()
                    Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function	: InsertGM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This Function inserts the cls_GM_PurchaseOrder Object to the database
    ''' by inserting a new record.
    ''' </summary>
    ''' <param name="typGM_PurchaseOrder">
    ''' Object of cls_GM_PurchaseOrder class.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <param name="bWithinTxn">
    ''' Boolean: Pass True if call from other class create it own Txn
    ''' </param>
    ''' <remarks>
    ''' This is used to insert the cls_GM_PurchaseOrder object to the database
    ''' as a new record.
    ''' <code>
    ''' Call clsGMPurchaseOrder.InsertGM_PurchaseOrder(typGM_PurchaseOrder, typConnection)
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function InsertGM_PurchaseOrder(ByVal typGM_PurchaseOrder As cls_GM_PurchaseOrder, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Returns True only when the insert ran, the new ID was read and, outside a caller's
        ' transaction, the insert was committed.
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_GM_PurchaseOrder(typGM_PurchaseOrder, typConnection)
            If bWithinTxn Then
                bResult = True
            Else
                bResult = typConnection.dbcConnector.BeginTransaction()
            End If
            If bResult = True Then bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bResult = True Then
                ' The identity is read straight after the insert and before the commit, and only
                ' on success, so the object carries its new ID when this returns True.
                typGM_PurchaseOrder.ID = typConnection.dbcConnector.Identity()
            End If

            If bWithinTxn = False Then
                If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If bResult = False Then
                If bWithinTxn = False Then Call typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function	: IsExist_GM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to Check whether the object already exist in the database.
    ''' </summary>
    ''' <param name="sOrderNo">
    ''' String: Order number.
    ''' </param>
    ''' <param name="sProductCode">
    ''' String: Product code.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <remarks>
    ''' This Function returns if GM_PurchaseOrder Exist in the System. 
    ''' <code>
    '''    Select Case IsExist_GM_PurchaseOrder(sID, "", typConnection)
    '''        Case True
    '''            Call typConnection.UserInterface.DisplayMessage(resClientMessage.AddDuplicate, typConnection.UserInterface.ClientMessageType.Warning, MsgBoxStyle.OKOnly)
    '''            Return True
    '''        Case False
    '''            ' do nothing
    '''        Case Else
    '''            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    '''    End Select
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function IsExist_GM_PurchaseOrder(ByVal sOrderNo As String, ByVal sProductCode As String, ByVal typConnection As clsConnectionVars) As Boolean

        ' The result starts as True, so an error in the query also reports the row as existing.
        ' Only an empty dataset gives False.
        IsExist_GM_PurchaseOrder = True
        Try
            Dim strSQL As String = ""
            ' Only the ID column is fetched, because the check needs to know only whether a row
            ' exists.
            strSQL = "SELECT [ID] FROM [GM_PurchaseOrder] "
            strSQL += " WHERE "
            strSQL += " [PurchaseOrderNo] = " & typConnection.dbcConnector.Str2SQL(sOrderNo)
            strSQL += " AND [ProductCode] = " & typConnection.dbcConnector.Str2SQL(sProductCode)

            ' DatasetIsEmpty answers Yes, No or ErrorOccurred. Only Yes means that no matching row
            ' exists.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(strSQL))
                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case Else
                    ' do nothing
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function	: GetGM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function returns the object cls_GM_PurchaseOrder for the passed order number and product code
    ''' </summary>
    ''' <param name="sOrderNo">
    ''' String: Order number.
    ''' </param>
    ''' <param name="sProductCode">
    ''' String: Product code.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <remarks>
    ''' This Function returns the object cls_GM_PurchaseOrder for the passed order number and product code. Note that
    ''' only one record will match the criteria this is specially used to perform data manipulation
    ''' of that record.
    ''' <code>
    ''' Select Case IsExist_GM_PurchaseOrder(sOrderNo, sProductCode, typConnection)
    '''   Case True
    '''       Call typConnection.UserInterface.DisplayMessage(resClientMessage.AddDuplicate, typConnection.UserInterface.ClientMessageType.Warning, MsgBoxStyle.OKOnly)
    ''' End Select
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetGM_PurchaseOrder(ByVal sOrderNo As String, ByVal sProductCode As String, ByVal typConnection As clsConnectionVars) As cls_GM_PurchaseOrder
        Dim typGM_PurchaseOrder As New cls_GM_PurchaseOrder, dtsDataset As DataSet
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT * FROM [GM_PurchaseOrder] "
            strSQL += " WHERE "
            strSQL += " [PurchaseOrderNo] = " & typConnection.dbcConnector.Str2SQL(sOrderNo)
            strSQL += " AND [ProductCode] = " & typConnection.dbcConnector.Str2SQL(sProductCode)

            ' If more than one row has this order number and product code, Populate copies only
            ' the first.
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' On an empty result or an error, a new blank object is returned, never Nothing.
                Case DBConnector.TrueFalseErrorType.False
                    typGM_PurchaseOrder = Populate_GM_PurchaseOrder(dtsDataset, typConnection)
                Case Else
                    ' do nothing

            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try

        Return typGM_PurchaseOrder

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function	: GetSQL_Insert_GM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This Function returns the SQL required to insert the cls_GM_PurchaseOrder Object
    ''' by inserting a new record.
    ''' </summary>
    ''' <param name="typGM_PurchaseOrder">
    ''' Object of cls_GM_PurchaseOrder class.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <remarks>
    ''' This is used to insert the cls_GM_PurchaseOrder object to the database
    ''' as a new record.
    ''' <code>
    ''' Call clsGMPurchaseOrder.InsertGM_PurchaseOrder(typGM_PurchaseOrder, typConnection)
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_GM_PurchaseOrder(ByVal typGM_PurchaseOrder As cls_GM_PurchaseOrder, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typGM_PurchaseOrder
                strSQL = " INSERT INTO [GM_PurchaseOrder] "
                strSQL += " ( "
                strSQL += "  [PurchaseOrderNo] "
                strSQL += ", [SupplierCode] "
                strSQL += ", [SupplierName] "
                strSQL += ", [ProductCode] "
                strSQL += ", [ProductDescription] "
                strSQL += ", [QtyOrdered] "
                strSQL += ", [QtyReceived] "
                strSQL += ", [Processed] "
                strSQL += ", [ProcessedDate] "
                strSQL += ", [DownloadedDate] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & typConnection.dbcConnector.Str2SQL(.PurchaseOrderNo)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.SupplierCode)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                ' The quantities and Processed are added in their default string form, without
                ' quoting.
                strSQL += ", " & .QtyOrdered
                strSQL += ", " & .QtyReceived
                strSQL += ", " & .Processed
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDate)
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.DownloadedDate)
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a runnable statement that calls LogCriticalError with
            ' this method's name, instead of an empty string. Executing it logs the error and
            ' inserts nothing.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function	: GetSQL_Update_GM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This Function returns the SQL which updates the database for the passed cls_GM_PurchaseOrder object. 
    ''' </summary>
    ''' <param name="typGM_PurchaseOrder">
    ''' Object of cls_GM_PurchaseOrder class.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <remarks>
    ''' This is used to update the Database for the GM_PurchaseOrder object.
    ''' <code>
    ''' Call clsGMPurchaseOrder.UpdateGM_PurchaseOrder(typGM_PurchaseOrder, typConnection)
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_GM_PurchaseOrder(ByVal typGM_PurchaseOrder As cls_GM_PurchaseOrder, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typGM_PurchaseOrder

                ' Only the supplier, the quantities and DownloadedDate are changed.
                ' ProductDescription, Processed and ProcessedDate keep their stored values.
                strSQL = " UPDATE [GM_PurchaseOrder] "
                strSQL += " SET "
                strSQL += " [SupplierCode] = " & typConnection.dbcConnector.Str2SQL(.SupplierCode)
                strSQL += ", [SupplierName] = " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                strSQL += ", [QtyOrdered] = " & .QtyOrdered
                strSQL += ", [QtyReceived] = " & .QtyReceived
                strSQL += ", [DownloadedDate] = " & typConnection.dbcConnector.Date2SQL(.DownloadedDate)
                ' Rows are matched on product code and order number, not on ID, so every row with
                ' that pair gets these values.
                strSQL += " WHERE "
                strSQL += " [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                strSQL += " AND [PurchaseOrderNo] = " & typConnection.dbcConnector.Str2SQL(.PurchaseOrderNo)

            End With

        Catch ex As Exception
            ' On failure a LogCriticalError call is returned in place of the update, so executing
            ' the result changes no purchase order row.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' -----------------------------------------------------------------------------
    ''' Function	: GetSQL_Delete_GM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This Function returns the SQL needed to delete the record of the
    ''' cls_GM_PurchaseOrder Object from the database.
    ''' </summary>
    ''' <param name="typGM_PurchaseOrder">
    ''' Object of cls_GM_PurchaseOrder class.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_GM_PurchaseOrder(ByVal typGM_PurchaseOrder As cls_GM_PurchaseOrder, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [GM_PurchaseOrder] "
            strSQL += " WHERE "
            ' The row is chosen by ID alone, so the object must carry the ID it was loaded with or
            ' got on insert.
            strSQL += " [ID] = " & typGM_PurchaseOrder.ID

        Catch ex As Exception
            ' On failure a LogCriticalError call is returned in place of the delete, so no row is
            ' removed.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the select used by the search-clause lookup. The column list matches the fields that
    ''' Populate_GM_PurchaseOrder reads.
    ''' </summary>
    Public Shared Function GetSQL_GM_PurchaseOrder(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [PurchaseOrderNo] "
            strSQL += ", [SupplierCode] "
            strSQL += ", [SupplierName] "
            strSQL += ", [ProductCode] "
            strSQL += ", [ProductDescription] "
            strSQL += ", [QtyOrdered] "
            strSQL += ", [QtyReceived] "
            strSQL += ", [Processed] "
            strSQL += ", [ProcessedDate] "
            strSQL += ", [DownloadedDate] "
            strSQL += " FROM [GM_PurchaseOrder] "
            ' sCondition is appended directly after the table name, so it must begin with a space
            ' and its own WHERE or ORDER BY, for example " WHERE [ID] = 5". An empty condition
            ' selects every row.
            strSQL += sCondition

        Catch ex As Exception
            ' On failure a LogCriticalError call is returned in place of the select, so no
            ' purchase order rows come back.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function	: GetGM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function returns the object cls_GM_PurchaseOrder for the passed ID
    ''' </summary>
    ''' <param name="lGM_PurchaseOrderID">
    ''' long: ID of GM Purchase Order.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <remarks>
    ''' This Function returns the object cls_GM_PurchaseOrder for the passed ID. Note that
    ''' only one record will match the criteria this is specially used to perform data manipulation
    ''' of that record.
    ''' <code>
    ''' Select Case IsExist_GM_PurchaseOrder(sOrderNo, sProductCode, typConnection)
    '''   Case True
    '''       Call typConnection.UserInterface.DisplayMessage(resClientMessage.AddDuplicate, typConnection.UserInterface.ClientMessageType.Warning, MsgBoxStyle.OKOnly)
    ''' End Select
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetGM_PurchaseOrder(ByVal lGM_PurchaseOrderID As Long, ByVal typConnection As clsConnectionVars) As cls_GM_PurchaseOrder
        Dim typGM_PurchaseOrder As New cls_GM_PurchaseOrder
        Try
            ' The ID is turned into a search clause and passed to the String overload below. Two
            ' arguments select that overload, not the one taking an order number and a product
            ' code.
            typGM_PurchaseOrder = GetGM_PurchaseOrder(" WHERE [ID] = " & lGM_PurchaseOrderID, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return typGM_PurchaseOrder
    End Function


    ''' -----------------------------------------------------------------------------
    ''' Function	: GetGM_PurchaseOrder
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function returns the object cls_GM_PurchaseOrder for the passed search clause
    ''' </summary>
    ''' <param name="sSearchClause">
    ''' String: Condition to retrieve data.
    ''' </param>
    ''' <param name="typConnection">
    ''' Object of clsConnectionVars class.
    ''' </param>
    ''' <remarks>
    ''' This Function returns the object cls_GM_PurchaseOrder for the passed search clause. Note that
    ''' only one record will match the criteria this is specially used to perform data manipulation
    ''' of that record.
    ''' <code>
    ''' Select Case IsExist_GM_PurchaseOrder(sOrderNo, sProductCode, typConnection)
    '''   Case True
    '''       Call typConnection.UserInterface.DisplayMessage(resClientMessage.AddDuplicate, typConnection.UserInterface.ClientMessageType.Warning, MsgBoxStyle.OKOnly)
    ''' End Select
    ''' </code>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetGM_PurchaseOrder(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_GM_PurchaseOrder
        Dim typGM_PurchaseOrder As New cls_GM_PurchaseOrder
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_GM_PurchaseOrder(typConnection, sSearchClause)

            ' If the clause matches several rows, only the first is returned. If it matches none,
            ' a blank object is returned.
            typGM_PurchaseOrder = Populate_GM_PurchaseOrder(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return typGM_PurchaseOrder

    End Function


    Public Sub New()
        ' This class is a module type of thing, joust there to provide functions
        ' Do not want any instances of it
    End Sub

End Class
