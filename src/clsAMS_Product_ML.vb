''' <summary>
''' Builds and runs SQL for the per-language text of a product (code, description, manufacturer,
''' brand, model) in AMS_Product_ML, where each row is identified by AMS_ProductID together with
''' LanguageID. The GetSQL_ functions only return statement text. Update_AMS_Product_ML ties them
''' together: it asks IsExist_AMS_Product_ML whether the pair already has a row, then executes the
''' UPDATE or the INSERT as one transaction. IsExist_AMS_Product_ML answers by running the SELECT
''' builder with a WHERE filter. Every builder catches its own errors, reports them through the
''' connection's handler, and returns an EXEC LogCriticalError call naming itself instead of the
''' statement.
''' </summary>
Public Class clsAMS_Product_ML
    Public Shared Function GetSQL_Insert_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, _
                                                   ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_AMS_Product_ML = ""
        Try
            With typAMS_Product
                GetSQL_Insert_AMS_Product_ML = " INSERT INTO [AMS_Product_ML] "
                GetSQL_Insert_AMS_Product_ML &= " ( "
                GetSQL_Insert_AMS_Product_ML &= "  [Code] "
                GetSQL_Insert_AMS_Product_ML &= ", [Description] "
                GetSQL_Insert_AMS_Product_ML &= ", [Manufacturer] "
                GetSQL_Insert_AMS_Product_ML &= ", [Brand] "
                GetSQL_Insert_AMS_Product_ML &= ", [Model] "
                GetSQL_Insert_AMS_Product_ML &= ", [AMS_ProductID] "
                GetSQL_Insert_AMS_Product_ML &= ", [LanguageID] "
                GetSQL_Insert_AMS_Product_ML &= " ) "
                GetSQL_Insert_AMS_Product_ML &= " VALUES "
                GetSQL_Insert_AMS_Product_ML &= " ( "
                ' Text values go through the connector's Str2SQL before concatenation, while the
                ' two key columns below are appended as raw numbers; values must stay in the same
                ' order and count as the column list above.
                GetSQL_Insert_AMS_Product_ML &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_AMS_Product_ML &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_AMS_Product_ML &= ", " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                GetSQL_Insert_AMS_Product_ML &= ", " & typConnection.dbcConnector.Str2SQL(.Brand)
                GetSQL_Insert_AMS_Product_ML &= ", " & typConnection.dbcConnector.Str2SQL(.Model)
                ' The product's own ID fills AMS_ProductID; the table's [ID] column is given no
                ' value here.
                GetSQL_Insert_AMS_Product_ML &= ", " & .ID
                ' The language is not a parameter but sysInfo.CurrentLanguageID, so the row is
                ' written for whichever language is current when the SQL is built.
                GetSQL_Insert_AMS_Product_ML &= ", " & sysInfo.CurrentLanguageID
                GetSQL_Insert_AMS_Product_ML &= " ) "
            End With
        Catch excError As Exception
            ' On any exception the caller receives a LogCriticalError call carrying this method's
            ' name instead of a partly built statement, so executing the result logs the failure
            ' rather than running broken SQL.
            GetSQL_Insert_AMS_Product_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Update_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, _
                                                   ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_AMS_Product_ML = ""
        Try
            With typAMS_Product
                GetSQL_Update_AMS_Product_ML = " UPDATE [AMS_Product_ML] "
                GetSQL_Update_AMS_Product_ML &= " SET "
                GetSQL_Update_AMS_Product_ML &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_AMS_Product_ML &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_AMS_Product_ML &= ", [Manufacturer] = " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                GetSQL_Update_AMS_Product_ML &= ", [Brand] = " & typConnection.dbcConnector.Str2SQL(.Brand)
                GetSQL_Update_AMS_Product_ML &= ", [Model] = " & typConnection.dbcConnector.Str2SQL(.Model)
                ' Filtering on both product and current language means only that language's row
                ' changes; if none matches, the UPDATE affects zero rows.
                GetSQL_Update_AMS_Product_ML &= " WHERE "
                GetSQL_Update_AMS_Product_ML &= " [AMS_ProductID] "
                GetSQL_Update_AMS_Product_ML &= " = "
                GetSQL_Update_AMS_Product_ML &= .ID
                GetSQL_Update_AMS_Product_ML &= " AND [LanguageID] = " & sysInfo.CurrentLanguageID
            End With
        Catch excError As Exception
            GetSQL_Update_AMS_Product_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, _
                                                   ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_AMS_Product_ML = ""
        Try
            ' The filter is on AMS_ProductID alone, so this removes the product's rows for every
            ' language at once, not just the current one.
            GetSQL_Delete_AMS_Product_ML = " DELETE [AMS_Product_ML] "
            GetSQL_Delete_AMS_Product_ML &= " WHERE "
            GetSQL_Delete_AMS_Product_ML &= " [AMS_ProductID] = " & typAMS_Product.ID
        Catch excError As Exception
            GetSQL_Delete_AMS_Product_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_AMS_Product_ML(ByVal typConnection As clsConnectionVars, _
                                  Optional ByVal sCondition As String = "") As String
        GetSQL_AMS_Product_ML = ""
        Try
            GetSQL_AMS_Product_ML = " SELECT "
            GetSQL_AMS_Product_ML &= "  [ID] "
            GetSQL_AMS_Product_ML &= ", [Code] "
            GetSQL_AMS_Product_ML &= ", [Description] "
            GetSQL_AMS_Product_ML &= ", [Manufacturer] "
            GetSQL_AMS_Product_ML &= ", [Brand] "
            GetSQL_AMS_Product_ML &= ", [Model] "
            GetSQL_AMS_Product_ML &= ", [AMS_ProductID] "
            GetSQL_AMS_Product_ML &= ", [LanguageID] "
            GetSQL_AMS_Product_ML &= " FROM [AMS_Product_ML] "
            ' sCondition is appended verbatim after FROM, so it must begin with a space and carry
            ' its own WHERE keyword; the default empty string returns every row. For product 42
            ' and language 1, IsExist_AMS_Product_ML passes " WHERE [AMS_ProductID] = 42 AND
            ' [LanguageID] = 1".
            GetSQL_AMS_Product_ML &= sCondition
        Catch excError As Exception
            GetSQL_AMS_Product_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Insert-or-update that returns True only when ExecTransaction reports success; a failed
    ''' execution or a thrown exception is reported through Err_Handler and leaves the result False.
    ''' </summary>
    Public Shared Function Update_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, _
                                                       ByVal typConnection As clsConnectionVars) As Boolean
        Update_AMS_Product_ML = False
        Try
            Dim sSQL As String = ""

            ' The check reads the language from the handler's Language.CurrentLanguageID, while
            ' the builders read sysInfo.CurrentLanguageID, so the branch matches the written row
            ' only when both name the same language. A failed check returns False, which leads to
            ' an INSERT.
            If IsExist_AMS_Product_ML(typAMS_Product.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQL = GetSQL_Update_AMS_Product_ML(typAMS_Product, typConnection)
            Else
                sSQL = GetSQL_Insert_AMS_Product_ML(typAMS_Product, typConnection)
            End If
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                Update_AMS_Product_ML = True
            Else
                ' Nothing was thrown here, so the connector's stored exception is what gets
                ' reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function IsExist_AMS_Product_ML(ByVal lAMS_ProductID As Long, _
                                                ByVal iLanguageID As Integer, _
                                                ByVal typConnection As clsConnectionVars) As Boolean
        IsExist_AMS_Product_ML = False
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim sCondition As String = ""
            sCondition = " WHERE [AMS_ProductID] = " & lAMS_ProductID
            sCondition &= " AND [LanguageID] = " & iLanguageID
            sSQL = clsAMS_Product_ML.GetSQL_AMS_Product_ML(typConnection, sCondition)
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The result of DatasetIsEmpty is read as a three-way code: -1 means the query failed
            ' and is reported, 0 means rows were found, 1 means none; any other value leaves the
            ' result False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    IsExist_AMS_Product_ML = False
                Case 0
                    IsExist_AMS_Product_ML = True
                Case 1
                    IsExist_AMS_Product_ML = False
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
