''' <summary>
''' Loads, builds SQL for and saves the links between a formula and the products it makes, held as
''' cls_FML_FormulaProduct objects in the formula's FormulaProducts list. Reading runs from
''' GetFML_FormulaProduct or PopulateFormulaProducts through GetFormulaProducts to the query built
''' by GetSQL_FML_FormulaProduct, and Populate_FML_FormulaProduct turns each row into an object.
''' Saving goes through SaveFormulaProducts, which replaces the formula's link rows in one batch
''' built from GetSQL_Insert_FML_FormulaProduct. It then points Product.FormulaID at the formula in
''' two stages, the second through UpdateProductFormula and a user prompt. Every method is Shared
''' and takes a clsConnectionVars whose dbcConnector runs SQL and whose chlHandler receives caught
''' exceptions instead of rethrowing them.
''' </summary>
Public Class clsFormulaProduct

    ''' <summary>
    ''' Builds a new object from row lRow of the first table. On the True or Error result, or on any
    ''' caught exception, the object goes back as filled so far, so callers get a blank object with
    ''' ID 0 rather than Nothing. lRow must be below the row count, or the index error is caught and
    ''' a blank object is returned.
    ''' </summary>
    Public Shared Function Populate_FML_FormulaProduct(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_FormulaProduct
        Dim typFML_FormulaProduct As New cls_FML_FormulaProduct
        Dim typError As DBConnector.TrueFalseErrorType
        Dim row As DataRow
        Try
            typError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typError
                Case DBConnector.TrueFalseErrorType.False
                    row = dtsDataset.Tables(0).Rows(lRow)
                    ' Fields are converted in this order, so a DBNull or non-numeric value throws
                    ' at that field and leaves earlier fields filled and later ones at their
                    ' defaults.
                    typFML_FormulaProduct.ID = CLng(row.Item("ID"))
                    typFML_FormulaProduct.ProductID = CLng(row.Item("ProductID"))
                    typFML_FormulaProduct.FormulaID = CLng(row.Item("FormulaID"))
                    typFML_FormulaProduct.IsDefault = CInt(row.Item("IsDefault"))
                    typFML_FormulaProduct.Wastage = CDec(row.Item("Wastage"))
                    row = Nothing
                ' An empty dataset is not reported: the blank object is returned without a
                ' message.
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Populate_FML_FormulaProduct = typFML_FormulaProduct

    End Function

    ''' <summary>
    ''' Steps run in sequence and each later step runs only if the previous one returned True:
    ''' rewrite the link rows, then claim unassigned products, then ask about products on other
    ''' formulas.
    ''' </summary>
    Public Shared Function SaveFormulaProducts(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSaveOK As Boolean
        Dim typFormulaProduct As cls_FML_FormulaProduct
        Dim sSQL As String = ""
        Dim lCounter As Integer
        Try
            ' Nothing returns True without touching the database, but an empty list adds no
            ' inserts, so the DELETE alone runs and removes every link for the formula.
            If typFormula.FormulaProducts Is Nothing Then
                SaveFormulaProducts = True
                Exit Function
            End If

            ' For formula 7 with two products the batch becomes "DELETE ... WHERE FormulaID = 7
            ' INSERT ... INSERT ...", sent in one ExecTransaction call.
            sSQL = "DELETE FROM FML_FormulaProduct WHERE FormulaID = " & typFormula.ID
            For lCounter = 0 To typFormula.FormulaProducts.Count - 1
                typFormulaProduct = typFormula.FormulaProducts(lCounter)

                ' Writes the formula ID into each caller-owned product object, so products of a
                ' new or copied formula carry the ID both in the SQL and in memory afterwards.
                typFormula.FormulaProducts(lCounter).FormulaID = typFormula.ID
                sSQL = sSQL & GetSQL_Insert_FML_FormulaProduct(typFormula.FormulaProducts(lCounter), typConnection)
            Next lCounter
            bSaveOK = typConnection.dbcConnector.ExecTransaction(sSQL)


            'need to make sure that the product fact sheet formula for the products attached to this formula are up to date
            If bSaveOK Then
                'update product formula to the this formula
                sSQL = "UPDATE Product SET FormulaID = " & typFormula.ID
                ' The UPDATE ... FROM join form limits the change to Product rows linked to this
                ' formula through FML_FormulaProduct.
                sSQL = sSQL & " FROM FML_FormulaProduct"
                sSQL = sSQL & " INNER JOIN Product ON Product.ID = FML_FormulaProduct.ProductID "
                sSQL = sSQL & " WHERE FML_FormulaProduct.FormulaID = " & typFormula.ID

                'leave products that dont have a formula as yet.
                sSQL = sSQL & " AND Product.FormulaID = 0 "

                ' Only products whose FormulaID was 0 change here; products already on some other
                ' formula are left for UpdateProductFormula.
                bSaveOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            ' Runs after the zero-formula update, so those products already equal the formula ID
            ' and drop out of the prompt list built there.
            If bSaveOK Then
                bSaveOK = UpdateProductFormula(typFormula, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' bSaveOK starts False, so an exception before the first ExecTransaction returns False; a
        ' later exception returns the last step's result.
        SaveFormulaProducts = bSaveOK

    End Function

    ''' <summary>
    ''' Finds products linked to this formula that currently point to a different formula and, after
    ''' user confirmation, re-points them all. Only a False from ExecTransaction makes it return
    ''' False; an empty result, a No answer, the Error branch and caught exceptions all return True.
    ''' </summary>
    Private Shared Function UpdateProductFormula(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim sProductList As String
        Dim dsProds As DataSet
        Dim dtrRow As DataRow
        Dim lCounter As Integer
        Dim bSuccessful As Boolean = True
        Try
            sProductList = ""
            sSQL = ""
            sSQL = "SELECT Product.ID "
            ' The last argument names the result column, which is how the loop below reads
            ' ProductCode and ProductDesc.
            sSQL = sSQL & " , " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL = sSQL & " , " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL = sSQL & " FROM Product "
            sSQL = sSQL & " INNER JOIN FML_FormulaProduct ON (FML_FormulaProduct.FormulaID = " & typFormula.ID
            sSQL = sSQL & " AND FML_FormulaProduct.ProductID = Product.ID) "
            ' A LEFT JOIN keeps products with no Product_ML row in the current language in the
            ' list.
            sSQL = sSQL & " LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            'skip the products with no formula. They will be set when the product fact sheet is set.
            sSQL = sSQL & " WHERE Product.FormulaID > 0 AND Product.FormulaID <> " & typFormula.ID

            dsProds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsProds)
                Case DBConnector.TrueFalseErrorType.False
                    'create product list
                    For lCounter = 0 To dsProds.Tables(0).Rows.Count - 1
                        dtrRow = dsProds.Tables(0).Rows(lCounter)
                        ' Each product adds one tab-indented line such as "P100 - Blue paint"
                        ' followed by a newline, and the whole text becomes the only argument of
                        ' the SetProductFormula message.
                        sProductList = sProductList & vbTab &
                                        dtrRow.Item("ProductCode").ToString & " - " &
                                        dtrRow.Item("ProductDesc").ToString & vbNewLine

                        dtrRow = Nothing
                    Next

                    'q Are you sure you want to redefine the products using this formula to use this new formula
                    If typFormula.ReProcessingFlag = DBConnector.YesNoType.No AndAlso
                        typConnection.chlHandler.MLMsg_Handler("SetProductFormula", MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
                        {sProductList}) = MsgBoxResult.Yes Then

                        'update product formula to the this formula
                        sSQL = "UPDATE Product SET FormulaID = " & typFormula.ID
                        ' Unlike the update in SaveFormulaProducts this has no FormulaID = 0
                        ' filter, so every product linked to the formula is set to it.
                        sSQL = sSQL & " FROM FML_FormulaProduct"
                        sSQL = sSQL & " INNER JOIN Product ON Product.ID = FML_FormulaProduct.ProductID "
                        sSQL = sSQL & " WHERE FML_FormulaProduct.FormulaID = " & typFormula.ID

                        bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccessful
    End Function

    Public Shared Function GetSQL_Insert_FML_FormulaProduct(ByVal typFML_FormulaProduct As cls_FML_FormulaProduct, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFML_FormulaProduct
                ' ID is not in the column list, so its value is left to the table; the leading
                ' space lets the statement be appended directly after another one in a batch.
                sSQL = " INSERT INTO [FML_FormulaProduct] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ProductID] "
                sSQL = sSQL & ", [FormulaID] "
                sSQL = sSQL & ", [IsDefault] "
                sSQL = sSQL & ", [Wastage] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .ProductID
                sSQL = sSQL & ", " & .FormulaID
                sSQL = sSQL & ", " & .IsDefault
                ' Invariant culture always writes a period as the decimal mark, so 2.5 stays "2.5"
                ' instead of "2,5", which would split into an extra value in the VALUES list.
                sSQL = sSQL & ", " & .Wastage.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is an EXEC LogCriticalError call naming this method,
            ' and SaveFormulaProducts would place that call in its batch where the insert would
            ' have gone.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Update_FML_FormulaProduct(ByVal typFML_FormulaProduct As cls_FML_FormulaProduct, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFML_FormulaProduct
                ' Rewrites every column except ID and matches one row by its ID, so a link object
                ' loaded through Populate_FML_FormulaProduct keeps its key.
                sSQL = " UPDATE [FML_FormulaProduct] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ProductID] = " & .ProductID
                sSQL = sSQL & ", [FormulaID] = " & .FormulaID
                sSQL = sSQL & ", [IsDefault] = " & .IsDefault
                sSQL = sSQL & ", [Wastage] = " & .Wastage.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Delete_FML_FormulaProduct(ByVal typFML_FormulaProduct As cls_FML_FormulaProduct, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Removes one link row by its own ID, whereas SaveFormulaProducts removes all rows of
            ' a formula.
            sSQL = " DELETE [FML_FormulaProduct] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFML_FormulaProduct.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended as given after the joins, so it must carry its own leading space and
    ''' WHERE keyword; the empty default selects every link row.
    ''' </summary>
    Public Shared Function GetSQL_FML_FormulaProduct(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [FML_FormulaProduct].[ID] "
            sSQL = sSQL & ", [FML_FormulaProduct].[ProductID] "
            sSQL = sSQL & ", [FML_FormulaProduct].[FormulaID] "
            sSQL = sSQL & ", [FML_FormulaProduct].[IsDefault] "
            sSQL = sSQL & ", [FML_FormulaProduct].[Wastage] "

            'Reference table UOM
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "ID", "Param", "Param_ML", "UOMID")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Param", "Param_ML", "UOMCode")

            'Reference table Product
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")

            'get product specific gravity for cost calculations
            sSQL = sSQL & ", Product.SpecificGravity "
            sSQL = sSQL & ", Product.SOH_UOMID "

            sSQL = sSQL & " FROM [FML_FormulaProduct] "
            ' LEFT JOINs keep link rows whose product, translation or unit is missing, with those
            ' extra columns returned as null.
            sSQL = sSQL & " LEFT JOIN Product ON Product.ID = FML_FormulaProduct.ProductID "
            sSQL = sSQL & " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            sSQL = sSQL & " AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            'Reference table UOM
            sSQL = sSQL & " LEFT JOIN Param ON Param.ID = Product.SOH_UOMID  "
            sSQL = sSQL & " LEFT JOIN Param_ML ON (Param.ID = Param_ML.ParamID AND Param_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the link rows of one formula with the product and unit columns added; if an
    ''' exception occurs before the query result is assigned, the empty DataSet created here is
    ''' returned.
    ''' </summary>
    Public Shared Function GetFormulaProducts(ByVal lFormulaID As Long,
                                          ByVal typConnection As clsConnectionVars) As DataSet
        Dim sSQL As String
        Dim dsFormulaProducts As New DataSet
        Dim typError As DBConnector.TrueFalseErrorType

        Try
            sSQL = ""
            sSQL = GetSQL_FML_FormulaProduct(typConnection, " WHERE FML_FormulaProduct.FormulaID = " & lFormulaID)
            dsFormulaProducts = typConnection.dbcConnector.GetDataSet(sSQL)
            typError = typConnection.dbcConnector.DatasetIsEmpty(dsFormulaProducts)
            'We have to worry about them having 1) Nothing defined and 2) some old records without a DefaultEntry value defined

            Select Case typError
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Case Else covers both the empty and non-empty results, so SetDefault runs even
                ' when the formula has no product rows.
                Case Else
                    'set default on the dataset
                    Mod_GlobalVariables.gcmlFunction.SetDefault(dsFormulaProducts, "")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dsFormulaProducts

    End Function

    ''' <summary>
    ''' Appends to the existing FormulaProducts list without clearing it, so calling it twice on the
    ''' same formula duplicates every entry.
    ''' </summary>
    Public Shared Sub PopulateFormulaProducts(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars)
        Try

            Dim dsFormulaProducts As DataSet
            Dim lCounter As Integer

            'Make sure all the existing formula products are populated.

            dsFormulaProducts = GetFormulaProducts(typFormula.ID, typConnection)

            'record formula products
            If typConnection.dbcConnector.DatasetIsEmpty(dsFormulaProducts) = (DBConnector.TrueFalseErrorType.False) Then
                For lCounter = 0 To dsFormulaProducts.Tables(0).Rows.Count - 1
                    typFormula.FormulaProducts.Add(Populate_FML_FormulaProduct(dsFormulaProducts, typConnection, lCounter))
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' sSearchClause is passed through as the WHERE condition; only the first matching row is read,
    ''' and no match yields a blank object.
    ''' </summary>
    Public Shared Function GetFML_FormulaProduct(ByVal sSearchClause As String,
                                              ByVal typConnection As clsConnectionVars) As cls_FML_FormulaProduct
        Dim sSQL As String
        Dim typResult As New cls_FML_FormulaProduct


        Try
            sSQL = ""
            sSQL = GetSQL_FML_FormulaProduct(typConnection, sSearchClause)
            typResult = Populate_FML_FormulaProduct(typConnection.dbcConnector.GetDataSet(sSQL),
                                               typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function

End Class
