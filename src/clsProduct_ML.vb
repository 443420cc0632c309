''' <summary>
''' Builds and runs SQL for the Product_ML table, whose rows hold a product's code and descriptions
''' per language, keyed by product ID and language ID. GetSQL_Product_ML builds a SELECT with a tail
''' supplied by the caller. Update_Product_ML uses that SELECT to check whether a row exists for the
''' product in the connection's current language. It then runs either the GetSQL_Update_Product_ML
''' text or the GetSQL_Insert_Product_ML text as a transaction. IsExist_Product_ML answers the
''' existence question for a language the caller chooses. The builders report errors through the
''' connection's error handler and hand back an empty string or a LogCriticalError call instead of
''' throwing.
''' </summary>
Public Class clsProduct_ML
#Region "Insert & Update Class"

    ''' <summary>
    ''' Return SQL string to insert a Product_ML Record.
    ''' </summary>
    ''' <returns>Return SQL insert string.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_Product_ML(ByVal typProduct As cls_Product _
                                                , ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typProduct

                ' Check that mandatory fields are not empty '
                If .Code = "" Then
                    ' An empty Code stops the build: the handler is told, and an empty string is
                    ' returned in place of SQL.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [Product_ML] "
                sSQL &= " ( "
                sSQL &= "  [ProductID] "
                sSQL &= ", [Code] "
                sSQL &= ", [LongDescription] "
                sSQL &= ", [ShortDescription] "
                sSQL &= ", [DGShippingDesc] "
                sSQL &= ", [Notes] "
                sSQL &= ", [LanguageID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LongDescription)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ShortDescription)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' Any exception during the build replaces the text with a LogCriticalError call naming
            ' this method.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Return SQL string to update a Product_ML.
    ''' </summary>
    ''' <param name="typProduct"></param>
    ''' <returns>Return SQL string</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_Product_ML(ByVal typProduct As cls_Product _
                                          , ByVal typConnection As clsConnectionVars) As String
        ' Every column is rewritten, including ProductID and LanguageID, with the same values the
        ' WHERE clause matches, so only the text fields actually change. If no row matches, the
        ' statement affects nothing.
        Dim sSQL As String = ""
        Try
            With typProduct
                ' Check that mandatory fields are not empty '
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [Product_ML] "
                sSQL &= " SET "
                sSQL &= " [ProductID] = " & .ID & ", "
                sSQL &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                sSQL &= " [LongDescription] = " & typConnection.dbcConnector.Str2SQL(.LongDescription) & ", "
                sSQL &= " [ShortDescription] = " & typConnection.dbcConnector.Str2SQL(.ShortDescription) & ", "
                sSQL &= " [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc) & ", "
                sSQL &= " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                sSQL &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "

                'Condition'
                sSQL &= " WHERE "
                sSQL &= " [ProductID] "
                sSQL &= " = "
                sSQL &= .ID
                ' Matching on both the product and the current language limits the update to that
                ' one language's row.
                sSQL &= " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


#End Region 'Insert & Update Class

#Region "Function Get Class"
    ''' <summary>
    ''' Return All/Selected Product_ML records.
    ''' </summary>
    ''' <param name="sCondition">Condition to select the Product_ML.</param>
    ''' <returns>Return SQL Select Product_ML records.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Product_ML(ByVal typConnection As clsConnectionVars _
                            , Optional ByVal sCondition As String = "" _
                            ) As String

        ' sCondition is appended verbatim after FROM, so it must start with a space and carry its
        ' own WHERE. The empty default selects every row.
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [Code] "
            sSQL &= ", [LongDescription] "
            sSQL &= ", [ShortDescription] "
            sSQL &= ", [DGShippingDesc] "
            sSQL &= ", [Notes] "
            sSQL &= ", [LanguageID] "
            sSQL &= " FROM [Product_ML] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Upserts the row for the current language. An existing row is updated, an empty result leads
    ''' to an insert, and a query error returns False before anything is written. True comes back
    ''' only when ExecTransaction succeeds. When Code is empty, the builders return an empty string,
    ''' and that empty text is what reaches ExecTransaction.
    ''' </summary>
    Public Shared Function Update_Product_ML(ByVal typProduct As cls_Product _
                                , ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' Checks for this product in the connection's current language, the same pair that the
            ' update's WHERE clause uses.
            Dim typExist As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(GetSQL_Product_ML(typConnection, " WHERE [ProductID] = " & typProduct.ID & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID)))
            If typExist = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                    , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return blnReturn
            End If
            If typExist = DBConnector.TrueFalseErrorType.False Then
                sSQL = GetSQL_Update_Product_ML(typProduct, typConnection)
            Else
                sSQL = GetSQL_Insert_Product_ML(typProduct, typConnection)
            End If

            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                'Return true only if there are no errors.
                blnReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                    , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' The language comes from the caller here, so any language can be checked. A query error is
    ''' reported and then falls through to return False, just like a missing row or an exception.
    ''' </summary>
    Public Shared Function IsExist_Product_ML(ByVal lProductID As Long _
                                            , ByVal iLanguageID As Integer _
                                            , ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Product_ML(typConnection, " WHERE [ProductID] = " & lProductID & " AND [LanguageID] = " & iLanguageID)

            Dim typDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bReturn

    End Function
#End Region 'Function Get Class

End Class
