''' <summary>
''' Reads and writes rows of the ProductWebsite table, where each row pairs a ProductID with a
''' WebsiteID under its own ID. The GetSQL_ functions only build SQL text by joining strings and
''' numbers. The Insert, Update and Delete functions run that text through the connection's
''' dbcConnector in a begin, execute, commit sequence, and roll back on failure. Reads go the other
''' way: GetSQL_ProductWebsite builds a SELECT with the caller's clause, the connector returns a
''' DataSet, and Populate_ProductWebsiteList turns the rows of its first table into
''' cls_ProductWebsite objects. Exceptions are caught in each function and passed to
''' chlHandler.Err_Handler with that function's name.
''' </summary>
Public Class clsProductWebsite
#Region "Populate Functions"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Populate_ProductWebsiteList function will get a list of ProductWebsite datatypes
    ''' </summary>
    ''' <param name="dtsDataset">Dataset</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <param name="iRow">Integer</param>
    ''' <returns>List of type cls_ProductWebsite</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_ProductWebsiteList(ByVal dtsDataset As DataSet, _
         ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) _
         As List(Of cls_ProductWebsite)
        ' Starts empty, so an empty or failed result gives the caller an empty list rather than
        ' Nothing.
        Dim lstProductWebsite As New List(Of cls_ProductWebsite)
        Dim tecError As DBConnector.TrueFalseErrorType
        Dim objRow As DataRow
        Try
            ' DatasetIsEmpty gives a three-way answer. Only the False case, meaning there are
            ' rows, fills the list; an empty result matches no case and returns the empty list
            ' silently.
            tecError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tecError
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first table is read, and one object is added per row in row order.
                    For Each objRow In dtsDataset.Tables(0).Rows
                        Dim typBecause As New cls_ProductWebsite

                        ' CType throws if a column holds DBNull. The catch below then returns the
                        ' rows built so far; for example, a null ProductID on the third row gives
                        ' a list of two.
                        typBecause.ID = CType(objRow.Item("ID"), Integer)
                        typBecause.ProductID = CType(objRow.Item("ProductID"), Integer)
                        typBecause.WebsiteID = CType(objRow.Item("WebsiteID"), Integer)

                        lstProductWebsite.Add(typBecause)
                        objRow = Nothing
                    Next
                ' When DatasetIsEmpty returns -1, the connector's stored exception is reported and
                ' the list stays empty.
                Case -1
                    typConnection.chlHandler.Err_Handler _
                       (System.Reflection.MethodBase.GetCurrentMethod().Name, _
                       typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return lstProductWebsite
    End Function
#End Region

    ''' <summary>
    ''' Runs one UPDATE inside its own transaction and returns True only when both the execute and
    ''' the commit succeed.
    ''' </summary>
    Public Shared Function UpdateProductWebsite(ByVal typProductWebsite As cls_ProductWebsite,
            ByVal typConnection As clsConnectionVars) As Boolean

        Dim bStatus As Boolean = False
        Dim strSQL As String

        Try
            strSQL = ""

            ' Begin DB transaction
            typConnection.dbcConnector.BeginTransaction()

            ' The builder is called after BeginTransaction. If building fails, the builder returns
            ' an EXEC LogCriticalError statement instead of throwing, and that text is what gets
            ' executed here.
            strSQL = GetSQL_Update_ProductWebsite _
                            (typProductWebsite, typConnection)

            ' Execute SQL
            bStatus = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' If action successful, 
            If bStatus Then
                ' The commit result replaces the execute result, so a failed commit turns True
                ' into False and leads to the rollback below.
                bStatus = _
                    typConnection.dbcConnector.CommitTransaction()
            End If

            ' If action failed, rollback transaction and set error message
            If bStatus = False Then
                ' Reached on either an execute failure or a commit failure. The transaction is
                ' rolled back and then the connector's stored exception is reported.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Exp As Exception
            ' An exception anywhere in the sequence, including in BeginTransaction itself, also
            ' triggers a rollback before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return bStatus
    End Function

    ''' <summary>
    ''' Follows the same sequence as UpdateProductWebsite, but also clears the connector's stored
    ''' exception after reporting it.
    ''' </summary>
    Public Shared Function InsertProductWebsite(ByVal typProductWebsite As cls_ProductWebsite,
            ByVal typConnection As clsConnectionVars) As Boolean

        Dim bStatus As Boolean = False
        Dim strSQL As String

        Try
            strSQL = ""

            ' Begin DB transaction
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_ProductWebsite _
                            (typProductWebsite, typConnection)

            ' Execute SQL
            bStatus = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' If action successful, 
            If bStatus Then
                bStatus = _
                    typConnection.dbcConnector.CommitTransaction()
            End If

            ' If action failed, rollback transaction and set error message
            If bStatus = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' Clearing stops this failure's exception from being returned again by a later
                ' GetErrorException call.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch Exp As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return bStatus
    End Function

    ''' <summary>
    ''' Removes a single row matched only by the object's ID. ProductID and WebsiteID play no part
    ''' in the match.
    ''' </summary>
    Public Shared Function DeleteProductWebsite(ByVal typProductWebsite As cls_ProductWebsite,
            ByVal typConnection As clsConnectionVars) As Boolean

        Dim bStatus As Boolean = False
        Dim strSQL As String

        Try
            strSQL = ""

            ' Begin DB transaction
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Delete_ProductWebsite _
                            (typProductWebsite, typConnection)

            ' Execute SQL
            bStatus = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' If action successful, 
            If bStatus Then
                bStatus = _
                    typConnection.dbcConnector.CommitTransaction()
            End If

            ' If action failed, rollback transaction and set error message
            If bStatus = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch Exp As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return bStatus
    End Function

#Region "Product Websites"
    ''' <summary>
    ''' Replaces every website link for a product with the given list. The delete and all the
    ''' inserts go to the database as one batch, in one transaction.
    ''' </summary>
    Public Shared Function SaveProductWebsitesForProduct(ByVal lProductID As Long,
        ByVal lstProductWebsites As List(Of cls_ProductWebsite), ByVal typConnection As clsConnectionVars) As Boolean
        ' Stays False if an exception occurs before CompleteTransaction returns.
        Dim blnStatus As Boolean = False
        Dim strSQL As String
        Dim typProductWebsite As cls_ProductWebsite

        Try
            strSQL = ""

            ' Every existing link for the product is removed first, so the batch replaces the
            ' product's links rather than adding to them. With an empty list, only this DELETE
            ' runs, and the product ends up with no links.
            strSQL = " DELETE [ProductWebsite] "
            strSQL += " WHERE "
            strSQL += " [ProductID] = " & lProductID

            'Insert product websites
            For Each typProductWebsite In lstProductWebsites
                ' Each INSERT takes its ProductID from the list item, not from lProductID.
                ' vbNewLine separates the statements within the one batch.
                strSQL &= vbNewLine & GetSQL_Insert_ProductWebsite(typProductWebsite, typConnection)
            Next

            ' The delete and the inserts are committed together, or rolled back and reported.
            blnStatus = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return blnStatus
    End Function
#End Region

#Region "SQL Statements"

    ''' <summary>
    ''' Builds an INSERT that sets only ProductID and WebsiteID and leaves ID out. For ProductID 7
    ''' and WebsiteID 3, the values part reads "(  7, 3 )", with the numbers written unquoted.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProductWebsite(ByVal typProductWebsite As cls_ProductWebsite,
            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            Dim typData As cls_ProductWebsite = typProductWebsite

            strSQL = " INSERT INTO [ProductWebsite] "
            strSQL &= " ( "
            strSQL &= "  [ProductID] "
            strSQL &= ", [WebsiteID] "
            strSQL &= " ) "
            strSQL &= " VALUES "
            strSQL &= " ( "
            strSQL &= "  " & typData.ProductID
            strSQL &= ", " & typData.WebsiteID
            strSQL &= " ) "

            ' Clears only the local alias; the caller's object is untouched.
            typData = Nothing

        Catch Exp As Exception
            ' On failure the caller still receives runnable SQL, which is a call to
            ' LogCriticalError with this function's name as a quoted string.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Overwrites both columns of the row whose ID matches. For ID 12 the statement ends with
    ''' "WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_ProductWebsite(ByVal typProductWebsite As cls_ProductWebsite,
            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            Dim typData As cls_ProductWebsite = typProductWebsite

            strSQL = " UPDATE [ProductWebsite] "
            strSQL &= " SET "
            strSQL &= "  [ProductID] = " & typData.ProductID
            strSQL &= ", [WebsiteID] = " & typData.WebsiteID
            strSQL &= " WHERE "
            strSQL &= " [ID] "
            strSQL &= " = "
            strSQL &= typData.ID

            typData = Nothing

        Catch Exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the object's ID alone, the same text DeleteProductWebsite executes.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ProductWebsite(ByVal typProductWebsite As cls_ProductWebsite,
            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [ProductWebsite] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typProductWebsite.ID

        Catch Exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, whose trailing space separates the
    ''' two. The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_ProductWebsite(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [WebsiteID] "
            strSQL &= " FROM [ProductWebsite] "
            strSQL &= sCondition

        Catch Exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
#End Region

#Region "GetProductWebsite Collection Functions"
    Public Shared Function GetProductWebsite(ByVal lProductWebsiteID As Long, ByVal typConnection As clsConnectionVars) As cls_ProductWebsite
        Dim typProductWebsite As New cls_ProductWebsite
        Try
            ' The ID becomes a WHERE clause for the string overload. The pre-created empty object
            ' is what gets returned if that call throws.
            typProductWebsite = GetProductWebsite(" WHERE [ID] = " & lProductWebsiteID, typConnection)

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try
        Return typProductWebsite
    End Function

    ''' <summary>
    ''' When several rows match, only the first returned row is used. When none match, a new default
    ''' object is returned.
    ''' </summary>
    Public Shared Function GetProductWebsite(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ProductWebsite
        Dim lstProductWebsite As New List(Of cls_ProductWebsite)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ProductWebsite(typConnection, sSearchClause)

            lstProductWebsite = Populate_ProductWebsiteList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstProductWebsite.Count() > 0 Then
                Return lstProductWebsite(0)
            Else
                Return New cls_ProductWebsite
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching row in dataset order, or an empty list when there are none or on
    ''' error.
    ''' </summary>
    Public Shared Function GetProductWebsiteList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_ProductWebsite)
        Dim lstProductWebsite As New List(Of cls_ProductWebsite)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ProductWebsite(typConnection, sSearchClause)

            lstProductWebsite = Populate_ProductWebsiteList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return lstProductWebsite
    End Function

#End Region

End Class
