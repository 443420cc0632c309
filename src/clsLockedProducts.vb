' Reads, writes and replaces rows of the LockedProducts table, each row linking a product ID to a
' sender/receiver ID. Each SQL statement is built as text by a GetSQL_ builder and then run
' through the connector in typConnection. Failures go to that object's error handler rather than
' being thrown. Reads run through GetSQL_LockedProducts and GetDataSet, then
' Populate_LockedProducts maps the first row into a cls_LockedProducts. SaveLockedProducts
' replaces a product's whole set by deleting its rows and then inserting each item in turn.
Option Explicit On

''' <summary>
''' Every member is Shared and takes a clsConnectionVars, which supplies both the database connector
''' and the error handler.
''' </summary>
Public Class clsLockedProducts

    ''' <summary>
    ''' Fill a LockedProducts class with data from dtvView.
    ''' </summary>
    ''' <param name="dtvView">DataView that contain LockedProducts informations.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <param name="lRow">The record on the view that will be select.</param>
    ''' <returns></returns>
    Public Shared Function Populate_LockedProducts(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_LockedProducts

        ' This new object is returned unchanged when the view or its table is missing, or when
        ' lRow is past the last row.
        Dim typRet As New cls_LockedProducts

        Try
            ' A missing view or table is reported using the connector's last error, not a fresh
            ' exception, and no row is read.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then '10
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then '20
                With dtvView.Item(CInt(lRow)) '30
                    ' A NULL ID or ProductID becomes 0, so a missing value and a zero value look
                    ' the same to callers.
                    If IsDBNull(.Item("ID")) Then
                        typRet.ID = 0
                    Else
                        typRet.ID = CType(.Item("ID"), Long)
                    End If
                    If IsDBNull(.Item("ProductID")) Then
                        typRet.ProductID = 0
                    Else
                        typRet.ProductID = CType(.Item("ProductID"), Long)
                    End If
                    ' This column has no DBNull check, so a NULL here throws inside CType. The
                    ' Catch then reports it, and the object is returned with ID and ProductID
                    ' already filled.
                    typRet.SenderReceiverID = CType(.Item("SenderReceiverID"), Long)
                End With '30
            End If '20
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRet

    End Function

    ''' <summary>
    ''' update the selected LockedProducts.
    ''' </summary>
    ''' <param name="typLockedProducts">LockedProducts informations.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns>'true' when succesfull.</returns>
    Public Shared Function UpdateLockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnRet As Boolean = False
        Try
            Dim strSQL As String = ""
            ' If the builder hit an exception, it returns an EXEC LogCriticalError statement, and
            ' that text is what gets executed here.
            strSQL = GetSQL_Update_LockedProducts(typLockedProducts, typConnection)
            blnRet = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not blnRet Then '10
                ' When ExecSQL reports failure, the connector's stored error is passed to the
                ' handler and False is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If '10
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Insert new LockedProducts.
    ''' </summary>
    ''' <param name="typLockedProducts">LockedProducts informations.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns>'true' when succesfull.</returns>
    Public Shared Function InsertLockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnRet As Boolean = False
        Try
            Dim strSQL As String = ""
            ' Same flow as UpdateLockedProducts. The builder leaves out ID, so the database must
            ' supply it.
            strSQL = GetSQL_Insert_LockedProducts(typLockedProducts, typConnection)
            blnRet = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not blnRet Then '10
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If '10
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Create the SQL statement for insert new LockedProducts.
    ''' </summary>
    ''' <param name="typLockedProducts">LockedProducts informations.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns>String that contain the INSERT INTO SQL statement.</returns>
    Public Shared Function GetSQL_Insert_LockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As clsConnectionVars) As String

        Dim strRet As String = ""
        Try
            With typLockedProducts
                ' With ProductID 5 and SenderReceiverID 12 this yields roughly INSERT INTO
                ' [LockedProducts] ( [ProductID], [SenderReceiverID] ) VALUES ( 5, 12 ). The
                ' numbers are written in directly, not as parameters.
                strRet = " INSERT INTO [LockedProducts] " '10
                strRet &= " ( " '20
                strRet &= "  [ProductID] " '30
                strRet &= ", [SenderReceiverID] " '40
                strRet &= " ) "
                strRet &= " VALUES "
                strRet &= " ( " '50
                strRet &= "  " & .ProductID '60
                strRet &= ", " & .SenderReceiverID '70
                strRet &= " ) "
            End With
        Catch ex As System.Exception
            ' The fallback replaces any partial text, so callers always receive a single statement
            ' that calls LogCriticalError with this method's name.
            strRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strRet

    End Function

    ''' <summary>
    ''' Create the SQL statement for update the LockedProducts.
    ''' </summary>
    ''' <param name="typLockedProducts">LockedProducts informations.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns>String that contain the updating SQL statement.</returns>
    Public Shared Function GetSQL_Update_LockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As clsConnectionVars) As String

        Dim strRet As String = ""
        Try
            With typLockedProducts
                ' With ID 3, ProductID 5 and SenderReceiverID 12 the statement ends in SET
                ' [ProductID] = 5, [SenderReceiverID] = 12 WHERE [ID] = 3. Only the row with that
                ' ID changes.
                strRet = " UPDATE [LockedProducts] " '10
                strRet &= " SET " '20
                strRet &= "  [ProductID] = " & .ProductID '30
                strRet &= ", [SenderReceiverID] = " & .SenderReceiverID '40
                strRet &= " WHERE " '50
                strRet &= " [ID] " '60
                strRet &= " = " '70
                strRet &= .ID '80
            End With
        Catch ex As System.Exception
            strRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strRet

    End Function

    Public Shared Function GetSQL_Delete_LockedProducts(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strRet As String = ""
        Try
            ' The filter is ProductID, not ID, so every locked row of the product is removed;
            ' lProductID 7 gives DELETE [LockedProducts] WHERE [ProductID] = 7.
            strRet = " DELETE [LockedProducts] "
            strRet &= " WHERE "
            strRet &= " [ProductID] = " & lProductID
        Catch ex As System.Exception
            strRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strRet

    End Function

    ''' <summary>
    ''' Create the SQL statement for select LockedProducts according to sCondition.
    ''' </summary>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <param name="sCondition">Search condition.</param>
    ''' <returns>String that contain the SELECT FROM SQL statement.</returns>
    Public Shared Function GetSQL_LockedProducts(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strRet As String = ""
        Try
            strRet = " SELECT " '10
            strRet &= "  [ID] " '20
            strRet &= ", [ProductID] " '30
            strRet &= ", [SenderReceiverID] " '40
            strRet &= " FROM [LockedProducts] " '50
            ' sCondition is added exactly as given after the FROM clause, so it must start with
            ' its own WHERE or ORDER BY. The empty default selects every row.
            strRet &= sCondition '60
        Catch ex As System.Exception
            strRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strRet

    End Function

    ''' <summary>
    ''' Find a LockedProducts.
    ''' </summary>
    ''' <param name="lLockedProductsID">Specify the LockedProducts ID.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns>LockedProducts class.</returns>
    Public Shared Function GetLockedProducts(ByVal lLockedProductsID As Long, ByVal typConnection As clsConnectionVars) As cls_LockedProducts

        Dim typRet As New cls_LockedProducts
        Try
            ' The argument is a String, so this calls the clause overload, for example with "
            ' WHERE [ID] = 42".
            typRet = GetLockedProducts(" WHERE [ID] = " & lLockedProductsID, typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRet

    End Function

    ''' <summary>
    ''' Find a LockedProducts.
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns></returns>
    Public Shared Function GetLockedProducts(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_LockedProducts

        Dim typRet As New cls_LockedProducts
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_LockedProducts(typConnection, sSearchClause)
            Dim dtsLockedProducts As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' A -1 result is reported, but execution still reaches the populate step below. Any
            ' exception that step raises is caught and reported as well.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLockedProducts) = -1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            ' Only row 0 is mapped. When the query returns several rows the rest are ignored, and
            ' when it returns none the new, unpopulated object comes back.
            typRet = Populate_LockedProducts(New DataView(dtsLockedProducts.Tables(0)), typConnection, 0)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRet

    End Function

    ''' <summary>
    ''' Check if the specified LockedProducts exists.
    ''' </summary>
    ''' <param name="lExceptID">LockedProducts ID to except from checking.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns>'true' when LockedProducts exists.</returns>
    Public Shared Function IsExist_LockedProducts(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""
            ' sCode goes through the connector's Str2SQL before being joined into a filter on
            ' [Code]. Rows whose ID equals lExceptID are excluded, so a record can be checked
            ' against all others except itself.
            strSQL = GetSQL_LockedProducts(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsLockedProducts As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' The connector's result maps as follows: -1 means an error and is reported as False,
            ' 0 returns True (a match exists), and 1 returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLockedProducts)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case 0
                    Return True
                Case 1
                    Return False
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after a caught exception or a DatasetIsEmpty value other than -1, 0 or 1.
        Return False

    End Function

    ''' <summary>
    ''' Update, Insert or Delete SenderReceiver LockedProducts.
    ''' </summary>
    ''' <param name="typProduct">Product informations.</param>
    ''' <param name="typConnection">Connection informations.</param>
    ''' <returns>'true' when succesfull.</returns>
    Public Shared Function SaveLockedProducts(ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars) As Boolean

        ' An unassigned Boolean starts as False, so an exception before the first statement runs
        ' returns False.
        Dim blnRet As Boolean
        Try
            Dim strSQL As String = ""
            ' Deleting first means the inserts below replace the stored set instead of adding to
            ' it.
            strSQL = GetSQL_Delete_LockedProducts(typProduct.ID, typConnection)
            blnRet = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' If the delete fails, no inserts are attempted.
            If Not blnRet Then Return False

            For Each typLockedProducts As cls_LockedProducts In typProduct.LockedProducts

                ' This overwrites each item's ProductID, so every inserted row is tied to this
                ' product whatever value the item held before.
                typLockedProducts.ProductID = typProduct.ID

                strSQL = GetSQL_Insert_LockedProducts(typLockedProducts, typConnection)
                blnRet = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' The loop stops at the first failed insert and False is returned; statements
                ' already run in the loop are not undone by this method.
                If Not blnRet Then Exit For

            Next

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' With an empty LockedProducts collection, the result is simply that of the delete. If an
        ' exception is caught after a successful step, the last stored value is returned.
        Return blnRet

    End Function

End Class
