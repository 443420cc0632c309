''' <summary>
''' Reads and writes WMS_CustomerProduct rows, which link a customer to a product with its own code,
''' description, comments and active flag. Reads build a SELECT from GetSQL_WMS_CustomerProduct plus
''' a caller-supplied clause, run it through the connection's connector, and map row 0 into a
''' cls_WMS_CustomerProduct through Populate_WMS_CustomerProduct; an object with ID 0 stands for no
''' match. Writes build INSERT, UPDATE or DELETE text in the GetSQL_ functions, which the caller
''' either runs itself or leaves to InsertWMS_CustomerProduct and UpdateWMS_CustomerProduct. Errors
''' go to the connection's handler rather than being thrown, so every function returns a default
''' value on failure.
''' </summary>
Public Class clsCustomerProduct

    ''' <summary>
    ''' Finds the customer's own link for a product; when none exists and the fallback is not
    ''' switched off, it retries once with the customer's parent debtor, so a customer with ID 12
    ''' and ParentID 7 falls back to the row for CustomerID 7. Only one parent level is tried.
    ''' </summary>
    Public Shared Function GetWMS_CustomerProduct(ByVal lCustomerID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotUseParentProduct As Boolean = False) As cls_WMS_CustomerProduct
        Dim typCustomerProduct As New cls_WMS_CustomerProduct
        Try
            typCustomerProduct = GetWMS_CustomerProduct(" WHERE ProductID = " & lProductID & " AND CustomerID = " & lCustomerID, typConnection)
            ' ID 0 means the lookup found no row, because Populate_WMS_CustomerProduct leaves a
            ' fresh object untouched when the dataset is empty.
            If typCustomerProduct.ID = 0 And Not bDoNotUseParentProduct Then
                Dim typDebtor As cls_Debtor = DBStructure.clsDebtor.GetDebtor(lCustomerID, typConnection, True, False)
                If typDebtor.ParentID > 0 Then
                    typCustomerProduct = GetWMS_CustomerProduct(" WHERE ProductID = " & lProductID & " AND CustomerID = " & typDebtor.ParentID, typConnection)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCustomerProduct
    End Function

    ''' <summary>
    ''' Maps row lRow of the first table into a new object; an empty dataset or a connector error
    ''' yields the blank object with ID 0.
    ''' </summary>
    Public Shared Function Populate_WMS_CustomerProduct(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_CustomerProduct
        Dim typWMS_CustomerProduct As New cls_WMS_CustomerProduct
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' Text columns go through ToString, so DBNull becomes an empty string; the ID
                    ' and Active columns are assigned directly, so a DBNull there raises and lands
                    ' in the Catch below.
                    With dtsDataset.Tables(0).Rows(lRow)

                        typWMS_CustomerProduct.ID = .Item("ID")
                        typWMS_CustomerProduct.CustomerID = .Item("CustomerID")
                        typWMS_CustomerProduct.ProductID = .Item("ProductID")
                        typWMS_CustomerProduct.ProductCode = .Item("ProductCode").ToString
                        typWMS_CustomerProduct.ProductDescription = .Item("ProductDescription").ToString
                        typWMS_CustomerProduct.Comments = .Item("Comments").ToString
                        typWMS_CustomerProduct.Active = .Item("Active")
                        ' LastUpdated is the only column guarded against null here; when it is
                        ' null the object's default value is kept.
                        If Not IsDBNull(.Item("LastUpdated")) Then typWMS_CustomerProduct.LastUpdated = .Item("LastUpdated")

                    End With
                Case DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    'no results
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_CustomerProduct
    End Function

    ''' <summary>
    ''' Builds the full UPDATE and hands it to clsCommonFunctions.CompleteTransaction, returning its
    ''' result; the result is False if building or running the update raises.
    ''' </summary>
    Public Shared Function UpdateWMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim strSQLScript As String = ""

            strSQLScript = GetSQL_Update_WMS_CustomerProduct(typWMS_CustomerProduct, typConnection)
            bOK = clsCommonFunctions.CompleteTransaction(typConnection, strSQLScript)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Runs the INSERT straight through ExecSQL rather than the transaction helper and returns
    ''' whether it succeeded; on failure the connector's last error is reported.
    ''' </summary>
    Public Shared Function InsertWMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim strSQLScript As String = ""

            strSQLScript = GetSQL_Insert_WMS_CustomerProduct(typWMS_CustomerProduct, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQLScript) Then
                bOK = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the database supplies it, and LastUpdated comes from
    ''' the server clock through getdate() rather than from the object. Text values are quoted by
    ''' Str2SQL, while the IDs and Active are appended as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLScript As String = ""
        Try
            With typWMS_CustomerProduct

                sSQLScript = " INSERT INTO [WMS_CustomerProduct] "
                sSQLScript &= " ( "
                sSQLScript &= "  [CustomerID] "
                sSQLScript &= ", [ProductID] "
                sSQLScript &= ", [ProductCode] "
                sSQLScript &= ", [ProductDescription] "
                sSQLScript &= ", [Comments] "
                sSQLScript &= ", [Active] "
                sSQLScript &= ", [LastUpdated] "
                sSQLScript &= " ) "
                sSQLScript &= " VALUES "
                sSQLScript &= " ( "
                sSQLScript &= "  " & .CustomerID
                sSQLScript &= ", " & .ProductID
                sSQLScript &= ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                sSQLScript &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                sSQLScript &= ", " & typConnection.dbcConnector.Str2SQL(.Comments)
                sSQLScript &= ", " & .Active
                sSQLScript &= ", getdate() "
                sSQLScript &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError naming this method, so a
            ' caller that runs the result executes that call instead of a half-built statement.
            sSQLScript = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLScript
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose ID matches the object's ID and stamps
    ''' LastUpdated with getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLScript As String = ""
        Try
            With typWMS_CustomerProduct

                sSQLScript = " UPDATE [WMS_CustomerProduct] "
                sSQLScript &= " SET "
                sSQLScript &= "  [CustomerID] = " & .CustomerID
                sSQLScript &= ", [ProductID] = " & .ProductID
                sSQLScript &= ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                sSQLScript &= ", [ProductDescription] = " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                sSQLScript &= ", [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments)
                sSQLScript &= ", [Active] = " & .Active
                sSQLScript &= ", [LastUpdated] = getdate() "
                sSQLScript &= " WHERE "
                sSQLScript &= " [ID] "
                sSQLScript &= " = "
                sSQLScript &= .ID

            End With

        Catch ex As Exception
            sSQLScript = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLScript
    End Function

    ''' <summary>
    ''' Works like the full update but leaves ProductCode, ProductDescription and Comments unchanged
    ''' in the table.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CustomerProduct_NonML(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLScript As String = ""
        Try
            With typWMS_CustomerProduct

                sSQLScript = " UPDATE [WMS_CustomerProduct] "
                sSQLScript &= " SET "
                sSQLScript &= "  [CustomerID] = " & .CustomerID
                sSQLScript &= ", [ProductID] = " & .ProductID
                sSQLScript &= ", [Active] = " & .Active
                sSQLScript &= ", [LastUpdated] = getdate() "
                sSQLScript &= " WHERE "
                sSQLScript &= " [ID] "
                sSQLScript &= " = "
                sSQLScript &= .ID

            End With

        Catch ex As Exception
            sSQLScript = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLScript
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the row with the object's ID; the caller has to run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLScript As String = ""
        Try
            sSQLScript = " DELETE [WMS_CustomerProduct] "
            sSQLScript &= " WHERE "
            sSQLScript &= " [ID] = " & typWMS_CustomerProduct.ID
        Catch ex As Exception
            sSQLScript = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLScript
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own WHERE
    ''' keyword, as the callers in this class do; an empty condition selects every row. The column
    ''' names here must stay in step with the ones Populate_WMS_CustomerProduct reads.
    ''' </summary>
    Public Shared Function GetSQL_WMS_CustomerProduct(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLScript As String = ""
        Try

            sSQLScript = " SELECT "
            sSQLScript &= "  [ID] "
            sSQLScript &= ", [CustomerID] "
            sSQLScript &= ", [ProductID] "
            sSQLScript &= ", [ProductCode] "
            sSQLScript &= ", [ProductDescription] "
            sSQLScript &= ", [Comments] "
            sSQLScript &= ", [Active] "
            sSQLScript &= ", [LastUpdated] "
            sSQLScript &= " FROM [WMS_CustomerProduct] "
            sSQLScript &= sCondition

        Catch ex As Exception
            sSQLScript = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLScript
    End Function

    Public Shared Function GetWMS_CustomerProduct(ByVal lWMS_CustomerProductID As Int64, ByVal typConnection As clsConnectionVars) As cls_WMS_CustomerProduct
        Dim typWMS_CustomerProduct As New cls_WMS_CustomerProduct
        Try
            ' For example, ID 42 produces the clause " WHERE [ID] = 42".
            typWMS_CustomerProduct = GetWMS_CustomerProduct(" WHERE [ID] = " & lWMS_CustomerProductID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_CustomerProduct
    End Function

    ''' <summary>
    ''' Runs the query for the given clause and maps only the first returned row, so a clause that
    ''' matches several rows returns whichever row the database lists first.
    ''' </summary>
    Public Shared Function GetWMS_CustomerProduct(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_CustomerProduct
        Dim typWMS_CustomerProduct As New cls_WMS_CustomerProduct
        Try
            Dim strSQLScript As String = ""

            strSQLScript = GetSQL_WMS_CustomerProduct(typConnection, sSearchClause)
            typWMS_CustomerProduct = Populate_WMS_CustomerProduct(typConnection.dbcConnector.GetDataSet(strSQLScript), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_CustomerProduct
    End Function

End Class
