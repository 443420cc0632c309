' Reads and writes product master rows in the Product table and its child tables, and answers
' smaller lookups about a product. Inserts and updates build one long SQL batch from the GetSQL_
' builders, run it through the connector's transaction, then chain the child savers. Each step
' runs only while every earlier one returned True, and the whole is committed or rolled back at
' the end unless the caller already holds a transaction. Reads go through GetSQL_Product, which
' wraps a language-aware select in a derived table so that callers' WHERE conditions see resolved
' column names; Populate_ProductList then maps the rows, and the Populate helpers fill display
' codes from parameter tables. When WMS linking is requested, a copy of the product under the
' customer's principal is inserted or updated through these same methods, inside the same
' transaction, and instances serve iGetDetails lookups filtered by constructor settings.
Imports DBConnector.DBApplication
Imports ManageParameters.clsParam
Imports ManageParameters.ParamType
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports CommonLibrary
Imports DBConnector
Imports Pricing
Imports ManageParameters

''' <summary>
''' Implements iGetDetails through its one instance method, GetDetails, which reads the
''' constructor's filters; every other member is Shared and needs no instance.
''' </summary>
Public Class clsProduct
    Implements iGetDetails

#Region " Class Variables "
    ''' <summary>
    ''' Filters applied only by GetDetails for code and description searches. A non-zero customer ID
    ''' limits results to shared rows (CustomerID 0), the customer's own rows and the parent's rows.
    ''' A non-zero group ID limits results to that group. The flag hides prototype products even
    ''' from users who are allowed to edit them. Only the constructors set these values, and they
    ''' stay fixed for the life of the instance.
    ''' </summary>
    Private ReadOnly _lCustomerID As Long, _lParentID As Long, _lProductGroupID As Long, _bSuppressPrototypes As Boolean
    ''' <summary>
    ''' Shared cache of translated checkbox captions. LoadCheckboxTranslations fills it, and every
    ''' caller of SetOwnStockOnlyText reuses it across instances. _lLastLanguageID records the
    ''' language the captions were loaded for, so switching language forces a reload.
    ''' </summary>
    Private Shared _sOwnStockOnly As String
    Private Shared _sCustomerStockOnly As String
    Private Shared _lLastLanguageID As Long
    Public Const _kDefaultTargetAmountUOMCode As String = "Kg"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds a lookup whose searches are limited to the given customer and parent. With
    ''' lCustomerID 0, neither ID is used as a filter. lProductGroupID 0 means no group filter.
    ''' </summary>
    Public Sub New(ByVal lCustomerID As Long, ByVal lParentID As Long, Optional lProductGroupID As Long = 0)
        _lCustomerID = lCustomerID
        _lParentID = lParentID
        _lProductGroupID = lProductGroupID
    End Sub

    ''' <summary>
    ''' Chains to the first constructor with group 0, then sets the prototype suppression that
    ''' GetDetails reads. The other constructors leave it False.
    ''' </summary>
    Public Sub New(ByVal lCustomerID As Long, ByVal lParentID As Long, ByVal bSuppressPrototypes As Boolean)
        Me.New(lCustomerID, lParentID)
        _bSuppressPrototypes = bSuppressPrototypes
    End Sub

    ''' <summary>
    ''' Leaves every filter at zero or False, so GetDetails applies only the Active,
    ''' prototype-permission, kit and caller-supplied filters.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region " Properties "

    Private _KitProductsOnly As Boolean
    ''' <summary>
    ''' When True, GetDetails adds IsKitProduct = Yes to code and description searches. ID searches
    ''' ignore it.
    ''' </summary>
    Public Property KitProductsOnly() As Boolean
        Get
            Return _KitProductsOnly
        End Get
        Set(ByVal Value As Boolean)
            _KitProductsOnly = Value
        End Set
    End Property

#End Region

#Region "Update Fields"

    ''' <summary>
    ''' Saves an existing product. Unless bHeaderOnly is set, it also saves alternates, units of
    ''' measure, bin classes, kit lines, report groups, labour rates, costs, prototype flags and
    ''' locked products. It then saves the WMS copy, the description and the custom fields. Returns
    ''' True only if every step succeeded. With bWIthinTxn the caller owns the transaction and must
    ''' commit or roll back; otherwise this method opens its own, ends it, and reports any failure
    ''' through Err_Handler.
    ''' </summary>
    Public Shared Function UpdateProduct(ByVal typProduct As cls_Product,
                                   ByVal typConnection As clsConnectionVars,
                                   Optional ByVal bWIthinTxn As Boolean = False,
                                   Optional ByVal bHeaderOnly As Boolean = False,
                                   Optional ByVal bLinkIMS_Products_To_WMS As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Dim lCount As Integer
        Dim sSQL As String = ""
        ' Set only when this method opened the transaction, so the catch rolls back only what this
        ' method owns and never touches a caller's transaction.
        Dim bTxnOpen As Boolean = False

        Try

            sSQL = ""
            ' Name of the SQL parameter that carries the image bytes. The update builders write it
            ' into the SET clause only when the image changed, and the same key fills typParams
            ' below.
            Dim sImageName As String = "?"
            Dim typParams As New Hashtable

            ' In the default language, or when multilingual text is display-only, all text columns
            ' are written to Product itself. Otherwise the NonML builder leaves Code,
            ' LongDescription, ShortDescription, DGShippingDesc and Notes out of the Product row,
            ' and Update_Product_ML writes them for the current language after the batch runs. The
            ' test at that later step is the exact negation of this one, so exactly one path
            ' writes the text.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_Product(typProduct, sImageName, typConnection)
            Else
                sSQL = GetSQL_Update_Product_NonML(typProduct, sImageName, typConnection)
            End If

            ' Child rows are appended to the same batch text, so the header and these children run
            ' in one ExecTransaction call and succeed or fail together.
            If bHeaderOnly = False Then
                With typProduct
                    ' Alternate products are replaced wholesale: every existing row is deleted,
                    ' then the current array is inserted. Removing an entry from the array
                    ' therefore removes it from the database, and an empty array deletes them all.
                    sSQL = sSQL & clsProdAltProd.GetSQL_Delete_ProdAltProd(.ID, typConnection)
                    For lCount = 0 To .AlternateProducts.Length - 1
                        sSQL = sSQL & clsProdAltProd.GetSQL_Insert_ProdAltProd(.AlternateProducts(lCount), "", typConnection)
                    Next

                    ' Units of measure are upserted by row ID: a positive ID updates the row,
                    ' while zero or negative inserts a new one. Units are not deleted first, so a
                    ' unit dropped from the array stays in the table.
                    For lCount = 0 To .AlternateUnitOfMeasures.Length - 1
                        If .AlternateUnitOfMeasures(lCount).ID > 0 Then
                            sSQL = sSQL & clsProdAltUOM.GetSQL_Update_ProdAltUOM(.AlternateUnitOfMeasures(lCount),
                                                                                 typConnection, "")
                        Else
                            sSQL = sSQL & clsProdAltUOM.GetSQL_Insert_ProdAltUOM(.AlternateUnitOfMeasures(lCount), "", typConnection)
                        End If
                    Next

                    ' Bin classes use the same delete-then-insert replacement as alternate
                    ' products, so the stored set always matches the collection.
                    sSQL = sSQL & clsProductBinClass.GetSQL_Delete_ProductBinClass(.ID, typConnection)
                    For lCount = 0 To .ProductBinClass.Count - 1
                        sSQL = sSQL & clsProductBinClass.GetSQL_Insert_ProductBinClass(.ProductBinClass(lCount), "", typConnection)
                    Next

                    ' Kit lines are touched only while the product is marked as a kit. Clearing
                    ' the kit flag leaves existing kit rows as they are.
                    If .IsKitProduct = DBConnector.YesNoType.Yes Then
                        For lCount = 0 To .KitProducts.Length - 1
                            ' A line with a component (KitProductID > 0) is updated when it
                            ' already has a row ID and inserted otherwise. A line whose component
                            ' was cleared but which still has a row ID falls through to the ElseIf
                            ' below.
                            If .KitProducts(lCount).KitProductID > 0 Then
                                If .KitProducts(lCount).ID > 0 Then
                                    sSQL = sSQL & clsProdKitProd.GetSQL_Update_ProdKitProd(.KitProducts(lCount), typConnection)
                                Else
                                    sSQL = sSQL & clsProdKitProd.GetSQL_Insert_ProdKitProd(.KitProducts(lCount), typConnection)
                                End If
                            ElseIf .KitProducts(lCount).ID > 0 Then
                                ' Detaches the existing kit row by saving it with ProductID 0
                                ' rather than deleting it. This also changes the caller's kit line
                                ' object, which keeps ProductID 0 after the call.
                                .KitProducts(lCount).ProductID = 0
                                sSQL = sSQL & clsProdKitProd.GetSQL_Update_ProdKitProd(.KitProducts(lCount), typConnection)
                            End If
                        Next
                    End If


                End With
            End If

            ' The transaction opens only after the batch text is built, so any failure while
            ' building the text never leaves a transaction open.
            If Not bWIthinTxn Then
                typConnection.dbcConnector.BeginTransaction()
                bTxnOpen = True
            End If
            ' When the image changed, its bytes travel as a parameter keyed by sImageName rather
            ' than inside the SQL text. Otherwise the batch has no image parameter, and the
            ' builders left ProductImage out of the SET list.
            If typProduct._ImageHasChanged Then
                typParams(sImageName) = clsImages.ImageToBytes(typProduct.ProductImage, eImageDocType.Product, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL, typParams)
            Else
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Update the multi-lingual fields now
            If bReturn Then
                ' Runs after the Product row is saved, in the same transaction. It writes the
                ' language-specific text that the NonML builder left out.
                If Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    bReturn = clsProduct_ML.Update_Product_ML(typProduct, typConnection)
                End If
            End If

            ' The dependent savers run in a fixed order, each guarded by bReturn. The first
            ' failure skips every later step and the commit.
            If bHeaderOnly = False Then
                If bReturn Then bReturn = clsProdReportGroup.SaveProductGroups(typProduct, typConnection)

                ' Labour and overhead hours are recalculated only for products that have a
                ' formula. UpdateProcedureLabourRates also returns True on its own for FormulaID
                ' 0.
                If bReturn And (typProduct.FormulaID > 0) Then
                    bReturn = UpdateProcedureLabourRates(typProduct, typConnection)
                End If

                ' Costs are saved from the UpdateProductCost object that the product carries, on
                ' every full save, whether or not a formula is set.
                If bReturn Then
                    bReturn = clsUpdateProductCosts.UpdateProductCosts(typProduct.UpdateProductCost, typConnection)
                End If

                ' Clears prototype flags on the formula and its components only when the product
                ' object asks for it through _UpdateFormulaPrototypeFlag.
                If bReturn And typProduct._UpdateFormulaPrototypeFlag Then
                    bReturn = UpdatePrototypeFlags(typProduct, typConnection)
                End If
                If bReturn Then bReturn = clsLockedProducts.SaveLockedProducts(typProduct, typConnection)

            End If

            ' Syncs the linked WMS copy only when linking is requested and a copy exists. The copy
            ' is saved with WMSProductID 0, so its own save stops at this test and does not
            ' recurse.
            If bLinkIMS_Products_To_WMS And typProduct.WMSProductID > 0 Then
                If bReturn Then bReturn = UpdateWMSProduct(typProduct, typConnection)
            End If

            'Copy Product Description
            If bReturn And typProduct.ProductDescription IsNot Nothing Then
                ' A product with no description object skips this step and keeps bReturn as it
                ' was.
                bReturn = clsProductDescription.SaveProductDescription(typProduct.ProductDescription, typConnection)
            End If


            'Copy Product Custom Fields
            If bReturn AndAlso typProduct.CustomFields.CustomFieldValues.Count > 0 Then
                ' Custom fields are saved only when at least one value exists. An empty collection
                ' leaves the stored custom fields untouched by this method.
                bReturn = clsProductCustomField.SaveProductCustomField(typProduct.CustomFields, typConnection)
            End If

            ' Only the owner of the transaction ends it. A failure in any step, or a failed
            ' commit, rolls back and reports the connector's last error. Inside a caller's
            ' transaction, the False result is handed back for the caller to handle.
            If Not bWIthinTxn Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                ' Cleared before the rollback, so the catch block does not roll back a second time
                ' if reporting the error throws.
                bTxnOpen = False
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            ' Exceptions are always reported. The rollback happens only for a transaction this
            ' method opened.
            If bTxnOpen Then
                typConnection.dbcConnector.RollbackTransaction()
                bReturn = False
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Clears the prototype flag on the product's formula, then on each component product of that
    ''' formula and on any other formula a line points to. Each statement runs through
    ''' ExecTransaction, so within UpdateProduct it joins that transaction. The loop stops at the
    ''' first failed statement and returns False.
    ''' </summary>
    Private Shared Function UpdatePrototypeFlags(ByVal typProduct As cls_Product,
                                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean
        Try
            Dim typFormula As cls_FML_Formula
            Dim sSQL As String = ""
            ' The formula and its lines are read before the formula's own flag is cleared. Only
            ' the lines are used after that.
            typFormula = clsFormula.GetFML_Formula(typProduct.FormulaID, typConnection, False, False)
            sSQL = "UPDATE FML_Formula SET IsPrototypeFlag = " & YesNoType.No &
                  " WHERE ID = " & typProduct.FormulaID
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn = False Then Return bReturn

            For lCount As Integer = 0 To typFormula.FormulaLines.Count - 1
                ' Lines without a product are skipped entirely, including any OtherFormulaID they
                ' carry.
                If typFormula.FormulaLines(lCount).ProductID > 0 Then
                    sSQL = "UPDATE Product SET IsPrototypeFlag = " & YesNoType.No &
                         " WHERE ID = " & typFormula.FormulaLines(lCount).ProductID
                    If typFormula.FormulaLines(lCount).OtherFormulaID > 0 Then
                        sSQL = sSQL & "UPDATE FML_Formula SET IsPrototypeFlag = " & YesNoType.No &
                             " WHERE ID = " & typFormula.FormulaLines(lCount).OtherFormulaID
                    End If
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' Leaving the loop with bReturn False makes UpdateProduct skip its remaining
                    ' steps and, if it owns the transaction, roll back.
                    If bReturn = False Then Exit For
                End If
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Pushes the IMS product's current details onto its linked WMS copy. A clone of the product
    ''' gets the WMS row ID and the principal owned by the product's customer. Its alternates are
    ''' remapped to matching products under that principal, and its units are matched to the WMS
    ''' product's existing unit rows by UOMID. The clone is then saved through UpdateProduct inside
    ''' the caller's transaction. Returns False on any exception.
    ''' </summary>
    Private Shared Function UpdateWMSProduct(ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            'Copy the non multi-ligual portion to WMS_Product
            'because the IMS products and WMS products are stored inside the same table
            Dim sSQL As String = ""
            Dim typWMSProduct As cls_Product
            Dim typarAltProd As New List(Of cls_ProdAltProd)
            Dim typarWMSAltUOM As New List(Of cls_ProdAltUOM)
            Dim typarAltUOM As New List(Of cls_ProdAltUOM)
            Dim typExistingUOM As cls_ProdAltUOM
            Dim typPrincipal As cls_WMS_Principal

            ' The principal is found through the product's customer. The WMS copy and its units
            ' are keyed by this principal's ID.
            typPrincipal = clsPrincipal.GetPrincipal(typConnection, "WHERE CustomerID = " & typProduct.CustomerID, True)
            ' The WMS product's existing unit rows. Below, each unit uses them to decide whether
            ' the copy updates an existing row or inserts a new one.
            typarWMSAltUOM = clsProdAltUOM.GetProductUnitsOfMeasure(typProduct.WMSProductID, typPrincipal.ID, typConnection)

            typWMSProduct = CType(typProduct.Clone, cls_Product)
            ' The clone takes the WMS row's ID so the update lands on that row. It is always a
            ' bought item and never a made one. WMSProductID 0 stops UpdateProduct from syncing
            ' the clone again.
            typWMSProduct.ID = typProduct.WMSProductID
            typWMSProduct.PrincipalID = typPrincipal.ID
            typWMSProduct.BuyItem = DBConnector.YesNoType.Yes
            typWMSProduct.MakeItem = DBConnector.YesNoType.No
            typWMSProduct.WMSProductID = 0
            ' Starts empty, so alternates with no match under the principal are dropped rather
            ' than carrying IMS product IDs.
            typWMSProduct.AlternateProducts = New cls_ProdAltProd() {}
            For Each typAltProd As cls_ProdAltProd In typProduct.AlternateProducts
                sSQL = ""
                ' GetDetail is called with the alternate's ID and an ID search. The string it
                ' leaves in sSQL is then used as a product code, so each alternate is matched to
                ' the principal's product with the same code. An empty result skips the alternate.
                ' So does a code with no product under the principal, because GetProductID then
                ' returns 0.
                clsCommonFunctions.GetDetail(typAltProd.AltProdID, sSQL, "", AdvancedTextBox.eSearchField.ID, "Product", "Code", "LongDescription", False, "", typConnection.chlHandler, "")
                If sSQL <> "" Then
                    ' A copy for the WMS row, so the IMS product's own alternates stay as they are.
                    Dim typWMSAltProd As New cls_ProdAltProd With {.ProductID = typWMSProduct.ID, .Rank = typAltProd.Rank, .IsAutoSubstitute = typAltProd.IsAutoSubstitute}
                    typWMSAltProd.AltProdID = GetProductID(sSQL, typPrincipal.ID, typConnection)
                    If typWMSAltProd.AltProdID > 0 Then
                        typarAltProd.Add(typWMSAltProd)
                    End If
                End If
            Next
            ' If no alternate maps, the clone keeps the empty array, and UpdateProduct's
            ' delete-then-insert clears the WMS product's alternates.
            If typarAltProd.Count > 0 Then
                typWMSProduct.AlternateProducts = typarAltProd.ToArray()
            End If

            For Each typIMSAltUOM As cls_ProdAltUOM In typProduct.AlternateUnitOfMeasures
                ' Matches by unit of measure rather than by row ID, because IMS and WMS unit rows
                ' have different IDs for the same unit. FirstOrDefault returns Nothing when the
                ' WMS product lacks that unit.
                typExistingUOM = typarWMSAltUOM.FirstOrDefault(Function(typCurrentUOM) typCurrentUOM.UOMID = typIMSAltUOM.UOMID)
                ' A copy for the WMS row, so only the copy carries the WMS product ID, row ID and
                ' principal, and the IMS product's own units stay as they are.
                Dim typWMSAltUOM As cls_ProdAltUOM = clsCommonFunctions.CopyObjectFields(typIMSAltUOM, New cls_ProdAltUOM)
                typWMSAltUOM.ProductID = typProduct.WMSProductID

                ' A unit the WMS product lacks gets ID 0, so UpdateProduct inserts it. A unit it
                ' already has takes the existing row ID and is updated. Either way the row carries
                ' the principal's ID. WMS units with no IMS counterpart are not in the array and
                ' are left as they are.
                If typExistingUOM Is Nothing Then
                    typWMSAltUOM.ID = 0
                    typWMSAltUOM.PrincipalID = typPrincipal.ID
                Else
                    typWMSAltUOM.ID = typExistingUOM.ID
                    typWMSAltUOM.PrincipalID = typPrincipal.ID
                End If
                typarAltUOM.Add(typWMSAltUOM)
            Next
            ' The array is replaced in full with the copies, so the clone sends no unit rows still
            ' keyed to the IMS product.
            typWMSProduct.AlternateUnitOfMeasures = typarAltUOM.ToArray

            ' Saves with full details inside the caller's transaction. The link flag is True, but
            ' the clone's WMSProductID is 0, so this call does not come back here.
            Return UpdateProduct(typWMSProduct, typConnection, True, False, True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
#End Region

#Region "Insert Fields"

    ''' <summary>
    ''' Creates a new product and its child rows. The header is inserted first so the new identity
    ''' is known. Alternates, units and bin classes then go in one batch keyed by that ID, followed
    ''' by report groups, locked products, kit lines, an optional WMS copy, the description and
    ''' custom fields. Each step runs only if every earlier one succeeded. On success the caller's
    ''' object gets its ID, and its Code under auto-numbering. Transaction ownership follows the
    ''' same rules as UpdateProduct.
    ''' </summary>
    Public Shared Function InsertProduct(ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars,
                                         Optional ByVal bWithinTxn As Boolean = False,
                                         Optional ByVal typProductDefaults As clsDefaultValueVar = Nothing,
                                         Optional ByVal bLinkIMS_Products_To_WMS As Boolean = False,
                                         Optional ByVal bIsProductStyle As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""
        Dim lCount As Integer
        Dim sProductCodeSQL As String = ""
        Dim bSowFileMakerID As Boolean = False
        Dim bTxnOpen As Boolean = False

        Try
            ' Defaults are read from the PRODUCT set unless the caller passes them.
            ' InsertWMS_Product passes the same object, so the nested insert reuses it.
            If typProductDefaults Is Nothing Then
                typProductDefaults = New clsDefaultValueVar(typConnection, "PRODUCT")
            End If

            ' The FileMaker ID is auto-numbered only when the PRODUCT default SHOW_FILEMAKERID
            ' equals the ID of the Yes row.
            bSowFileMakerID = Val(typProductDefaults.GetValue("SHOW_FILEMAKERID", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)

            With typProduct
                Dim sParamID As String = "@@ProductID"
                Dim sImageName As String = "?"
                Dim typParams As New Hashtable

                ' If the product code is empty we have to auto-generate the PRODUCT Code
                Dim bAutoGenerateProductCode As Boolean
                ' Auto-numbering is on when the AUTO_GENERATE_PRODUCT_CODE default equals the Yes
                ' value.
                bAutoGenerateProductCode = (Val(typProductDefaults.GetValue("AUTO_GENERATE_PRODUCT_CODE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection))

                ' All three conditions must hold: a supplied code is always kept, and product
                ' styles never get a generated code.
                If (typProduct.Code = "") And bIsProductStyle = False And bAutoGenerateProductCode Then
                    Dim cAUTO_NUMBER As cls_Param

                    ' The PRODUCT entry of AUTO_NUMBER holds the numbering settings. Its full
                    ' parameter row supplies the starting number read below.
                    cAUTO_NUMBER = _
                        clsParamVar.GetClass(typConnection, _
                                             "AUTO_NUMBER", _
                                             ManageParameters.ReturnTypes.Code, _
                                             "PRODUCT", _
                                             False)

                    Dim typCodeParam As ManageParameters.cls_Param = ManageParameters.clsParam.GetParam(cAUTO_NUMBER.ID, _
                                                                                                        cAUTO_NUMBER.Param, _
                                                                                                        typConnection.chlHandler)

                    'NumField1 is the PAD L
                    'NumField2 is the LAST NUMBER
                    'StrField1 is the PAD STR
                    Dim lCodeJustStartingNo As Long = CLng(typCodeParam.NumField2)

                    ' The code is worked out in SQL inside the same batch as the insert, not in VB
                    ' beforehand. Two candidates are generated, one from the PRODUCT numbering and
                    ' one from PRODUCT_STYLE. Each is restricted to codes at or above the starting
                    ' number, and the larger candidate wins.
                    sProductCodeSQL = "DECLARE @ProductCode AS Nvarchar(20)"
                    sProductCodeSQL += " SET @ProductCode = ("
                    ' GenerateNumber supplies the subquery that sets the variable. The extra
                    ' condition, with the starting number quoted as a string, keeps it to codes at
                    ' or above that number.
                    sProductCodeSQL = sProductCodeSQL & clsCommonFunctions.GenerateNumber(typConnection,
                                                                                          "PRODUCT",
                                                                                          "",
                                                                                          "",
                                                                                          False,
                                                                                          "AND [Code] >= " & typConnection.dbcConnector.Str2SQL(lCodeJustStartingNo),
                                                                                          0,
                                                                                          False)
                    sProductCodeSQL += " ) "
                    sProductCodeSQL += vbNewLine

                    sProductCodeSQL += "DECLARE @ProductStyleCode AS Nvarchar(20)"
                    sProductCodeSQL += " SET @ProductStyleCode = ("
                    sProductCodeSQL = sProductCodeSQL & clsCommonFunctions.GenerateNumber(typConnection,
                                                                                          "PRODUCT_STYLE",
                                                                                          "",
                                                                                          "",
                                                                                          False,
                                                                                          "AND [Code] >= " & typConnection.dbcConnector.Str2SQL(lCodeJustStartingNo),
                                                                                          0,
                                                                                          False)
                    sProductCodeSQL += " ) "
                    sProductCodeSQL += vbNewLine


                    ' Picks the larger candidate. Both are Nvarchar, so the comparison is textual:
                    ' '000120' beats '000115', but '9' would beat '10' when the codes differ in
                    ' length.
                    sProductCodeSQL += "SELECT @ProductCode = CASE WHEN @ProductCode > @ProductStyleCode THEN @ProductCode ELSE @ProductStyleCode END"
                    sProductCodeSQL += vbNewLine
                End If

                ' With a changed image, the VALUES list names the image parameter. Otherwise it
                ' writes the literal NULL, so a new product saved without an image stores none.
                If typProduct._ImageHasChanged Then
                    typParams(sImageName) = clsImages.ImageToBytes(typProduct.ProductImage, eImageDocType.Product, typConnection)
                    sSQL = GetSQL_Insert_Product(typProduct, sImageName, bSowFileMakerID, typConnection, sProductCodeSQL)
                Else
                    sSQL = GetSQL_Insert_Product(typProduct, "NULL", bSowFileMakerID, typConnection, sProductCodeSQL)
                End If

                ' The transaction opens after the SQL is built. bTxnOpen lets the catch roll back
                ' only a transaction this method started.
                If bWithinTxn = False Then
                    typConnection.dbcConnector.BeginTransaction()
                    bTxnOpen = True
                End If

                ' Only the image path needs the parameter table; the NULL path sends plain SQL.
                If typProduct._ImageHasChanged Then
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL, typParams)
                Else
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bReturn Then
                    ' The new ID is taken from the connector right after the header insert, before
                    ' the child batch runs. Every child row below is keyed by it.
                    typProduct.ID = typConnection.dbcConnector.Identity()

                    ' Reads back the stored code so the caller sees the generated value. This runs
                    ' whenever auto-numbering is on, including when a code was supplied; in that
                    ' case it returns that same code.
                    If bAutoGenerateProductCode Then
                        typProduct.Code = GetProduct(typConnection, typProduct.ID, False, True).Code
                    End If

                    ' Child inserts refer to the new product through the SQL variable @@ProductID,
                    ' declared once at the top of this batch, instead of repeating the literal ID.
                    sSQL = "DECLARE " & sParamID & " AS BIGINT " & vbNewLine
                    sSQL = sSQL & " SET " & sParamID & " = " & typProduct.ID & vbNewLine

                    For lCount = 0 To .AlternateProducts.Length - 1
                        sSQL = sSQL & clsProdAltProd.GetSQL_Insert_ProdAltProd(typProduct.AlternateProducts(lCount), sParamID, typConnection)
                    Next

                    For lCount = 0 To .AlternateUnitOfMeasures.Length - 1
                        sSQL = sSQL & clsProdAltUOM.GetSQL_Insert_ProdAltUOM(typProduct.AlternateUnitOfMeasures(lCount), sParamID, typConnection)
                    Next

                    For lCount = 0 To .ProductBinClass.Count - 1
                        sSQL = sSQL & clsProductBinClass.GetSQL_Insert_ProductBinClass(typProduct.ProductBinClass(lCount), sParamID, typConnection)
                    Next

                    ' All alternates, units and bin classes run as one batch. With empty
                    ' collections, only the variable declaration runs.
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                'Save the Product Report Group
                If bReturn Then bReturn = clsProdReportGroup.SaveProductGroups(typProduct, typConnection)
                ' Locked products are saved before kit lines. A failure here skips the kit lines,
                ' the WMS copy and everything after.
                If bReturn Then bReturn = clsLockedProducts.SaveLockedProducts(typProduct, typConnection)

                ' Kit lines are inserted one statement at a time after the header exists. Lines
                ' with no component are skipped. Each inserted line gets the new product ID
                ' written into the caller's object.
                If bReturn And .IsKitProduct = DBConnector.YesNoType.Yes Then
                    For Each kitProduct As cls_ProdKitProd In .KitProducts
                        If kitProduct.KitProductID <= 0 Then Continue For
                        kitProduct.ProductID = typProduct.ID
                        sSQL = clsProdKitProd.GetSQL_Insert_ProdKitProd(kitProduct, typConnection)

                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                        ' Stops at the first failed kit insert, leaving bReturn False so the later
                        ' steps and the commit are skipped.
                        If bReturn = False Then Exit For

                    Next
                End If

                'Copy the non multi-ligual portion to WMS_Product
                'because the IMS products and WMS products are stored inside the same table
                If bReturn And bLinkIMS_Products_To_WMS And typProduct.PrincipalID = -1 And typProduct.CustomerID > 0 Then
                    Dim typPrincipal As cls_WMS_Principal
                    ' A WMS copy is made only for a product with PrincipalID -1 that belongs to a
                    ' customer. The nested insert gives the copy the principal's ID, so the copy
                    ' cannot pass this test and start another copy. A customer whose principal
                    ' lookup gives ID 0 or less gets no copy, and the insert still succeeds.
                    typPrincipal = clsPrincipal.GetPrincipal(typConnection, "WHERE CustomerID = " & typProduct.CustomerID, True)
                    If typPrincipal.ID > 0 Then
                        bReturn = InsertWMS_Product(typProduct, typPrincipal, typConnection, typProductDefaults)
                    End If
                End If

                'Copy Product Description
                If bReturn And typProduct.ProductDescription IsNot Nothing Then
                    ' The description is saved against the new ID, which the caller's object did
                    ' not have before the insert.
                    typProduct.ProductDescription.ProductID = typProduct.ID
                    bReturn = clsProductDescription.SaveProductDescription(typProduct.ProductDescription, typConnection)
                End If


                'Copy Product Custom Fields
                If bReturn AndAlso typProduct.CustomFields.CustomFieldValues.Count > 0 Then
                    ' ID is reset to 0 so the custom field row is inserted fresh, and ProductID
                    ' points it at the new product.
                    typProduct.CustomFields.ID = 0
                    typProduct.CustomFields.ProductID = typProduct.ID
                    bReturn = clsProductCustomField.InsertProductCustomField(typProduct.CustomFields, typConnection)
                End If


                ' Commits or rolls back only a transaction this method opened. A failure inside a
                ' caller's transaction is returned as False for the caller to act on.
                If bWithinTxn = False Then
                    If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                    bTxnOpen = False
                    If Not bReturn Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End With

        Catch ex As Exception
            If bTxnOpen Then
                typConnection.dbcConnector.RollbackTransaction()
                bReturn = False
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Creates the WMS copy of a just-inserted IMS product under the given principal, then writes
    ''' the copy's ID back to the IMS row. It runs inside InsertProduct's transaction, and only
    ''' after the IMS row has its ID.
    ''' </summary>
    Private Shared Function InsertWMS_Product(ByVal typProduct As cls_Product, ByVal typPrincipal As cls_WMS_Principal,
                                             ByVal typConnection As clsConnectionVars, ByVal typProductDefaults As clsDefaultValueVar) As Boolean

        Try
            'Copy the non multi-lingual portion to WMS_Product
            'because the IMS products and WMS products are stored inside the same table
            Dim typWMSProduct As cls_Product
            Dim sSQL As String = ""
            Dim typarAltProd As New List(Of cls_ProdAltProd)


            typWMSProduct = CType(typProduct.Clone, cls_Product)
            ' ID 0 makes the copy a new row. The copy is only a bought item and carries the
            ' principal's ID, which is what stops InsertProduct from making a WMS copy of it.
            typWMSProduct.ID = 0
            typWMSProduct.PrincipalID = typPrincipal.ID
            typWMSProduct.BuyItem = DBConnector.YesNoType.Yes
            typWMSProduct.MakeItem = DBConnector.YesNoType.No
            typWMSProduct.AlternateProducts = New cls_ProdAltProd() {}
            ' Alternates are remapped by code to the principal's products, as in UpdateWMSProduct,
            ' and unmatched ones are dropped.
            For Each typAltProd As cls_ProdAltProd In typProduct.AlternateProducts
                sSQL = ""
                clsCommonFunctions.GetDetail(typAltProd.AltProdID, sSQL, "", AdvancedTextBox.eSearchField.ID, "Product", "Code", "LongDescription", False, "", typConnection.chlHandler, "")
                If sSQL <> "" Then
                    typAltProd.AltProdID = GetProductID(sSQL, typPrincipal.ID, typConnection)
                    If typAltProd.AltProdID > 0 Then
                        typarAltProd.Add(typAltProd)
                    End If
                End If
            Next
            If typarAltProd.Count > 0 Then
                typWMSProduct.AlternateProducts = typarAltProd.ToArray()
            End If

            ' Units on the clone are reset to new rows (ID 0, ProductID 0) under the principal.
            ' The insert batch passes @@ProductID to their SQL builder.
            For Each typIMSAltUOM As cls_ProdAltUOM In typWMSProduct.AlternateUnitOfMeasures
                typIMSAltUOM.ProductID = 0
                typIMSAltUOM.ID = 0
                typIMSAltUOM.PrincipalID = typPrincipal.ID
            Next


            ' A nested insert inside the current transaction that reuses the caller's defaults.
            ' Link is True, but the copy's principal ID keeps it from copying again.
            Dim bReturn As Boolean = InsertProduct(typWMSProduct, typConnection, True, typProductDefaults, True, False)
            If bReturn Then
                ' Records the link both on the in-memory IMS product and on its database row, so
                ' later updates can find the copy through WMSProductID.
                typProduct.WMSProductID = typWMSProduct.ID
                typConnection.dbcConnector.ExecSQL("UPDATE Product SET WMSProductID = " & typWMSProduct.ID & " WHERE ID = " & typProduct.ID)
            End If
            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "Retrieve Fields"

    ''' <summary>
    ''' Loads one product by ID through the condition overload. On failure the caller gets an empty
    ''' cls_Product rather than Nothing.
    ''' </summary>
    Public Shared Function GetProduct(ByVal typConnection As clsConnectionVars,
                                      ByVal lProductID As Long,
                                      Optional ByVal bGetImage As Boolean = False,
                                      Optional ByVal bBaseDetailsOnly As Boolean = False) As cls_Product

        Dim typProduct As New cls_Product
        Try
            ' The ID becomes a WHERE clause over the derived table built by GetSQL_Product.
            typProduct = GetProduct(typConnection, " WHERE [ID] = " & lProductID, bGetImage, bBaseDetailsOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProduct

    End Function

    ''' <summary>
    ''' Loads the first product matching sCondition, a WHERE clause over the resolved columns of
    ''' GetSQL_Product. No match yields a new cls_Product, and the lookup steps below still run for
    ''' it. bBaseDetailsOnly skips the principal and parameter lookups, which leaves their display
    ''' fields empty.
    ''' </summary>
    Public Shared Function GetProduct(ByVal typConnection As clsConnectionVars,
                                       ByVal sCondition As String,
                                       Optional ByVal bGetImage As Boolean = False,
                                       Optional ByVal bBaseDetailsOnly As Boolean = False) As cls_Product

        Dim typProduct As New cls_Product
        Try

            Dim sSQL As String = ""
            Dim dbConnection As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            Dim dtsDataset As System.Data.DataSet

            ' The same bGetImage must reach both the SQL builder and the mapper. The image column
            ' is selected only when asked for, and the mapper reads it only then.
            sSQL = GetSQL_Product(typConnection, sCondition, bGetImage)
            dtsDataset = dbConnection.GetDataSet(sSQL)
            ' Populate_Product keeps only the first mapped row, so a condition matching several
            ' products returns whichever row the database returns first.
            typProduct = Populate_Product(typConnection, dtsDataset, 0, bGetImage)

            Dim typCurrentProductDefaults As New clsDefaultValueVar(typConnection, "Product")
            ' Custom fields are loaded only when the product defaults switch them on, whether or
            ' not base details only were asked for.
            If typCurrentProductDefaults.GetValue_DefaultValue("USE_PRODUCT_CUSTOM_FIELDS") = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                Call PopulateCustomFields(typConnection, typProduct)
            End If

            If Not bBaseDetailsOnly Then
                Call PopulatePrincipal(typConnection, typProduct)
                Call PopulateProductGroup(typConnection, typProduct)
                Call PopulateDGClass(typConnection, typProduct)
                Call PopulateDGSubClass(typConnection, typProduct)
                Call PopulateDGPackGroup(typConnection, typProduct)
                Call PopulateProductType(typConnection, typProduct)
                Call PopulateTaxRate(typConnection, typProduct)
                Call PopulateExcise(typConnection, typProduct)

                ' Each unit ID is resolved to its code and description through
                ' PopulateUnitOfMeasures, which writes into the member pair passed ByRef.
                With typProduct
                    Call PopulateUnitOfMeasures(typConnection, .SOH_UOMID,
                                                ._SOH_UOM_Code,
                                                ._SOH_UOM_Description)
                    Call PopulateUnitOfMeasures(typConnection, .Purchase_UOMID,
                                                ._Purchase_UOM_Code,
                                                ._Purchase_UOM_Description)
                    Call PopulateUnitOfMeasures(typConnection, .Sales_UOMID,
                                                ._Sales_UOM_Code,
                                                ._Sales_UOM_Description)
                    Call PopulateUnitOfMeasures(typConnection, .Storage_UOMID,
                                                ._Storage_UOM_Code,
                                                ._Storage_UOM_Description)
                    Call PopulateUnitOfMeasures(typConnection, .DGPackTypeUOMID,
                                                ._DGPackTypeUOMCode,
                                                ._DGPackTypeUOMDescription)
                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProduct

    End Function

    ''' <summary>
    ''' List form of GetProduct: every matching row is mapped, then each product gets the same
    ''' optional lookups. An exception returns the list as it stood at that point.
    ''' </summary>
    Public Shared Function GetProductList(ByVal typConnection As clsConnectionVars,
                                      ByVal sCondition As String,
                                      Optional ByVal bGetImage As Boolean = False,
                                      Optional ByVal bBaseDetailsOnly As Boolean = False) As List(Of cls_Product)
        Dim arProducts As New List(Of cls_Product)
        Try

            Dim sSQL As String = ""
            Dim dbConnection As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            Dim dtsDataset As System.Data.DataSet

            sSQL = GetSQL_Product(typConnection, sCondition, bGetImage)
            dtsDataset = dbConnection.GetDataSet(sSQL)
            arProducts = Populate_ProductList(typConnection, dtsDataset, 0, bGetImage)

            Dim typCurrentProductDefaults As New clsDefaultValueVar(typConnection, "Product")
            ' Read once, then applied to every product in the loop rather than re-read per
            ' product.
            Dim bUseCustomFields As Boolean = (typCurrentProductDefaults.GetValue_DefaultValue("USE_PRODUCT_CUSTOM_FIELDS") = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID))

            For Each typProduct As cls_Product In arProducts
                If bUseCustomFields Then
                    Call PopulateCustomFields(typConnection, typProduct)
                End If

                If Not bBaseDetailsOnly Then
                    Call PopulatePrincipal(typConnection, typProduct)
                    Call PopulateProductGroup(typConnection, typProduct)
                    Call PopulateDGClass(typConnection, typProduct)
                    Call PopulateDGSubClass(typConnection, typProduct)
                    Call PopulateDGPackGroup(typConnection, typProduct)
                    Call PopulateProductType(typConnection, typProduct)
                    Call PopulateTaxRate(typConnection, typProduct)
                    Call PopulateExcise(typConnection, typProduct)

                    With typProduct
                        Call PopulateUnitOfMeasures(typConnection, .SOH_UOMID,
                                                    ._SOH_UOM_Code,
                                                    ._SOH_UOM_Description)
                        Call PopulateUnitOfMeasures(typConnection, .Purchase_UOMID,
                                                    ._Purchase_UOM_Code,
                                                    ._Purchase_UOM_Description)
                        Call PopulateUnitOfMeasures(typConnection, .Sales_UOMID,
                                                    ._Sales_UOM_Code,
                                                    ._Sales_UOM_Description)
                        Call PopulateUnitOfMeasures(typConnection, .Storage_UOMID,
                                                    ._Storage_UOM_Code,
                                                    ._Storage_UOM_Description)
                        Call PopulateUnitOfMeasures(typConnection, .DGPackTypeUOMID,
                                                    ._DGPackTypeUOMCode,
                                                    ._DGPackTypeUOMDescription)
                    End With
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arProducts
    End Function

    ''' <summary>
    ''' Returns the preferred description, falling back to the other when the preferred one is
    ''' empty. With the default ShortDescription, a product with short '' and long 'Blue paint 5L'
    ''' returns 'Blue paint 5L'. If both are empty, the result is empty.
    ''' </summary>
    Public Shared Function GetProductDescription(ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars, Optional ByVal eDefaultProductDescription As enmProductDescription = enmProductDescription.ShortDescription) As String
        Dim sReturn = ""

        Try
            Dim sPreferredDescription As String = ""
            Dim sAlternativeDescription As String = ""

            If eDefaultProductDescription = enmProductDescription.ShortDescription Then
                sPreferredDescription = typProduct.ShortDescription
                sAlternativeDescription = typProduct.LongDescription
            Else
                sPreferredDescription = typProduct.LongDescription
                sAlternativeDescription = typProduct.ShortDescription
            End If

            If sPreferredDescription <> "" Then
                sReturn = sPreferredDescription
            Else
                sReturn = sAlternativeDescription
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

#End Region

#Region "Detail changes"

    ''' <summary>
    ''' True when another product with this code exists under the principal. lExceptID is excluded
    ''' so an edited product does not match itself. The condition runs against GetSQL_Product's
    ''' derived table, so Code is that select's resolved column. A query error is reported and
    ''' returns False, as does an exception.
    ''' </summary>
    Public Shared Function IsExistProduct(ByVal sCode As String, ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsData As System.Data.DataSet
            Dim sCondition As String = ""

            sCondition = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sCondition &= " AND PrincipalID = " & lPrincipalID
            ' lExceptID 0 excludes nothing, which suits checking a code for a new product.
            If lExceptID > 0 Then sCondition &= " AND ID <> " & lExceptID

            sSQL = GetSQL_Product(typConnection, sCondition, False)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A non-empty result (False from DatasetIsEmpty) means the code is already taken.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Looks up the ID for a code under a principal, reading the Product table directly rather than
    ''' through the language-aware select. Returns 0 when no row matches or on error. With several
    ''' matches, the first row returned wins.
    ''' </summary>
    Public Shared Function GetProductID(ByVal sCode As String, ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim lID As Long = 0
        Try
            Dim sSQL As String = ""
            Dim dtsData As System.Data.DataSet

            sSQL = "SELECT ID from Product "
            sSQL &= " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSQL &= " AND PrincipalID = " & lPrincipalID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0

                Case DBConnector.TrueFalseErrorType.False
                    Return dtsData.Tables(0).Rows(0)("ID")

                Case DBConnector.TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lID
    End Function

#End Region

#Region "Populate Functions"

    ''' <summary>
    ''' Fills the principal's debtor code, debtor name and cycle-count setting from the principal
    ''' record with the product's PrincipalID.
    ''' </summary>
    Public Shared Sub PopulatePrincipal(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typPrincipal As cls_WMS_Principal = clsPrincipal.GetPrincipal(typConnection,
                                                               " WHERE ID = " & typProduct.PrincipalID, False)
            With typProduct
                ._PrincipalCode = typPrincipal.Customer.DebtorNo
                ._PrincipalDescription = typPrincipal.Customer.DebtorName
                ._PrincipalUseCycleCount = typPrincipal.UseCycleCounting
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Each of these Populate helpers resolves one ID to display values from the parameter table of
    ''' the named type. They write only underscore-prefixed fields and leave the ID itself
    ''' unchanged.
    ''' </summary>
    Public Shared Sub PopulateProductGroup(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("PRODUCT_GROUP", typProduct.ProductGroupID)
            With typProduct
                ._ProductGroupCode = typParam.Code
                ._ProductGroupDescription = typParam.Description
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateDGClass(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("DG_CLASS", typProduct.DGClassID)
            With typProduct
                ._DGClassCode = typParam.Code
                ._DGClassDescription = typParam.Description
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' For excise duty, NumField1 is stored as the rate and NumField2 as the excise unit-of-measure
    ''' ID; no description is copied.
    ''' </summary>
    Public Shared Sub PopulateExcise(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("EXCISE_DUTY", typProduct.ExciseDutyID)
            With typParam
                typProduct._ExciseCode = typParam.Code
                typProduct._ExciseRate = typParam.NumField1
                typProduct._ExciseUOMID = typParam.NumField2
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Public Shared Sub PopulateDGSubClass(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("DG_SUBCLASS", typProduct.DGSubClassID)
            With typProduct
                ._DGSubClassCode = typParam.Code
                ._DGSubClassDescription = typParam.Description
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateDGPackGroup(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("DG_PACKGROUP", typProduct.DGPackGroupID)
            With typProduct
                ._DGPackGroupCode = typParam.Code
                ._DGPackGroupDescription = typParam.Description
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateProductType(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", typProduct.ProductTypeID)
            With typProduct
                ._ProductTypeCode = typParam.Code
                ._ProductTypeDescription = typParam.Description
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Besides code and description, the tax parameter's NumField1 supplies the rate.
    ''' </summary>
    Public Shared Sub PopulateTaxRate(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("TAX", typProduct.TaxRateID)
            With typProduct
                ._TaxRateCode = typParam.Code
                ._TaxRateDescription = typParam.Description
                ._TaxRate = typParam.NumField1
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes through ByRef, so this one helper serves all five unit slots on the product.
    ''' </summary>
    Public Shared Sub PopulateUnitOfMeasures(ByVal typConnection As clsConnectionVars,
                                             ByVal lUomID As Long,
                                             ByRef sUOM_Code As String,
                                             ByRef sUOM_Description As String)
        Try
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", lUomID)
            sUOM_Code = typParam.Code
            sUOM_Description = typParam.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the product's custom field collection with the rows stored for its ID.
    ''' </summary>
    Public Shared Sub PopulateCustomFields(ByVal typConnection As clsConnectionVars, ByVal typProduct As cls_Product)
        Try
            typProduct.CustomFields = clsProductCustomField.GetProductCustomFields("WHERE ProductID = " & typProduct.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region "  Dataset Population Functions "

    ''' <summary>
    ''' Maps only the first row of the dataset. An empty dataset or an error yields a new
    ''' cls_Product. The whole dataset is mapped before the first item is taken.
    ''' </summary>
    Public Shared Function Populate_Product(ByVal typConnection As clsConnectionVars, ByVal dtsDataset As System.Data.DataSet, Optional ByVal lRow As Long = 0, Optional ByVal bGetImage As Boolean = False) As cls_Product
        Dim typProduct As New cls_Product
        Try
            Dim lstProducts As List(Of cls_Product) = Populate_ProductList(typConnection, dtsDataset, lRow, bGetImage)
            ' An empty list leaves the new, blank cls_Product in place.
            If lstProducts.Count > 0 Then typProduct = lstProducts(0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProduct

    End Function

    ''' <summary>
    ''' Maps each row of the first table to a cls_Product. Date columns that may be NULL are
    ''' guarded. Other columns are cast directly, so a NULL in one of them throws, and the catch
    ''' returns only the products added before that row. An empty dataset returns an empty list.
    ''' </summary>
    Public Shared Function Populate_ProductList(ByVal typConnection As clsConnectionVars, ByVal dtsDataset As System.Data.DataSet, Optional ByVal lRow As Long = 0, Optional ByVal bGetImage As Boolean = False) As List(Of cls_Product)
        Dim arProducts As New List(Of cls_Product)
        Try
            Dim dbConnection As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            ' DatasetIsEmpty reports three states, as used throughout this class: Error when the
            ' query failed (details in GetErrorException), False when rows are present, and True
            ' when there are none.
            Select Case dbConnection.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbConnection.GetErrorException, MsgBoxStyle.Critical)
                    Return arProducts

                Case DBConnector.TrueFalseErrorType.False
                    For Each drData As System.Data.DataRow In dtsDataset.Tables(0).Rows
                        Dim typProduct As New cls_Product
                        With typProduct
                            .ID = drData("ID")
                            .PrincipalID = drData("PrincipalID")
                            .Code = drData("Code").ToString()
                            .LongDescription = drData("LongDescription").ToString()
                            .ShortDescription = drData("ShortDescription").ToString()
                            .ProductGroupID = drData("ProductGroupID")
                            .ProductTypeID = drData("ProductTypeID")
                            .DGClassID = drData("DGClassID")
                            .DGSubClassID = drData("DGSubClassID")
                            .DGPackGroupID = drData("DGPackGroupID")
                            .DGShippingDesc = drData("DGShippingDesc").ToString()
                            .DGUNIDNumber = drData("DGUNIDNumber").ToString()
                            .TraceabilityID = drData("TraceabilityID")
                            .NonInventoryItem = CType(drData("NonInventoryItem"), DBConnector.YesNoType)
                            .NonSaleableItem = CType(drData("NonSaleableItem"), DBConnector.YesNoType)
                            .BuyItem = CType(drData("BuyItem"), DBConnector.YesNoType)
                            .MakeItem = CType(drData("MakeItem"), DBConnector.YesNoType)
                            .SOH_UOMID = drData("SOH_UOMID")
                            .Purchase_UOMID = drData("Purchase_UOMID")
                            .Storage_UOMID = drData("Storage_UOMID")
                            .Sales_UOMID = drData("Sales_UOMID")
                            .Shipping_UOMID = drData("Shipping_UOMID")
                            .TaxRateID = drData("TaxRateID")
                            .PackSize = drData("PackSize")
                            .CostPrice = drData("CostPrice")
                            .KiloPriced = CType(drData("KiloPriced"), DBConnector.YesNoType)
                            .FIFOAlertDays = CInt(drData("FIFOAlertDays"))
                            .Notes = drData("Notes").ToString()
                            .Active = CType(drData("Active"), DBConnector.YesNoType)
                            ' A NULL date keeps the cls_Product default instead of throwing in
                            ' CDate.
                            If Not (IsDBNull(drData("DateCreated"))) Then .DateCreated = CDate(drData("DateCreated"))
                            If Not (IsDBNull(drData("LastUpdated"))) Then .LastUpdated = CDate(drData("LastUpdated"))
                            .DGEPGNumber = drData("DGEPGNumber").ToString()
                            .DGPackTypeUOMID = drData("DGPackTypeUOMID")
                            .FormulaID = drData("FormulaID")
                            ' ProductImage is read only when requested, matching GetSQL_Product,
                            ' which selects the column only then. A NULL image stays Nothing.
                            If bGetImage Then
                                If Not (IsDBNull(drData("ProductImage"))) Then
                                    .ProductImage = clsImages.BytesToImage(CType(drData("ProductImage"), Byte()), typConnection)
                                Else
                                    .ProductImage = Nothing
                                End If
                            End If
                            .FlashPoint = drData("FlashPoint")
                            .Hazchem = drData("Hazchem").ToString()
                            If Not (IsDBNull(drData("SDSEffectiveDate"))) Then .SDSEffectiveDate = CDate(drData("SDSEffectiveDate"))
                            .IMDGCodePageNo = drData("IMDGCodePageNo").ToString()
                            .ProtectionID = drData("ProtectionID")
                            .PoisonSchedule = drData("PoisonSchedule").ToString()
                            .ContainerType = drData("ContainerType").ToString()
                            .SpecificGravity = drData("SpecificGravity")
                            .ExciseDutyID = drData("ExciseDutyID")
                            If Not (IsDBNull(drData("LastCostDate"))) Then .LastCostDate = CDate(drData("LastCostDate"))
                            .LastPurchaseCost = drData("LastPurchaseCost")
                            If Not (IsDBNull(drData("LastPurchaseDate"))) Then .LastPurchaseDate = CDate(drData("LastPurchaseDate"))
                            .LastLabourCost = drData("LastLabourCost")
                            .LastOverheadCost = drData("LastOverheadCost")
                            .LastMaterialCost = drData("LastMaterialCost")
                            .LastExternalProcCost = drData("LastExternalProcCost")
                            .LastPackagingCost = drData("LastPackagingCost")
                            If Not (IsDBNull(drData("LastProductionDate"))) Then .LastProductionDate = CDate(drData("LastProductionDate"))
                            .LastLandedCost = drData("LastLandedCost")
                            .CustomerID = drData("CustomerID")
                            .AlwaysPackaged = drData("AlwaysPackaged")
                            .ShelfLifeInterval = drData("ShelfLifeInterval")
                            .ShelfLifeIntervalID = drData("ShelfLifeIntervalID")
                            .MfgDateRequired = CType(drData("MfgDateRequired"), DBConnector.YesNoType)
                            .Wastage = drData("Wastage")
                            .RcptTestInterval = drData("RcptTestInterval")
                            .RcptTestIntervalID = drData("RcptTestIntervalID")
                            If Not (IsDBNull(drData("LastRcptTestDate"))) Then .LastRcptTestDate = CDate(drData("LastRcptTestDate"))
                            .COARequired = CType(drData("COARequired"), DBConnector.YesNoType)
                            .MandQARelease = CType(drData("MandQARelease"), DBConnector.YesNoType)
                            .ReceiptQuSetID = drData("ReceiptQuSetID")
                            .CompletionQuSetID = drData("CompletionQuSetID")
                            .DespatchQuSetID = drData("DespatchQuSetID")
                            .BatchStartQuSetID = drData("BatchStartQuSetID")
                            .BatchFinishQuSetID = drData("BatchFinishQuSetID")
                            .BatchIntervalQuSetID = drData("BatchIntervalQuSetID")
                            .ShiftStartQuSetID = drData("ShiftStartQuSetID")
                            .ShiftFinishQuSetID = drData("ShiftFinishQuSetID")
                            .BatchIssueQuSetID = drData("BatchIssueQuSetID")
                            .NoMixedPackages = CType(drData("NoMixedPackages"), DBConnector.YesNoType)
                            .QATestInterval = drData("QATestInterval")
                            .PurchaserID = drData("PurchaserID")
                            .CostMethodID = drData("CostMethodID")
                            .PackagePrefixID = drData("PackagePrefixID")
                            .ServingSize = drData("ServingSize")
                            .PosRelDateFormatID = drData("PosRelDateFormatID")
                            .IsPrototypeFlag = CType(drData("IsPrototypeFlag"), DBConnector.YesNoType)
                            .PurchasingOfficerID = drData("PurchasingOfficerID")
                            .PurchasingMethodID = drData("PurchasingMethodID")
                            .ReplenishMethodID = drData("ReplenishMethodID")
                            .SundryItem = CType(drData("SundryItem"), DBConnector.YesNoType)
                            .CreatedByID = drData("CreatedByID")
                            .UpdatedByID = drData("UpdatedByID")
                            .SalesNotes = drData("SalesNotes").ToString()
                            .SalesDescription = drData("SalesDescription").ToString()
                            .FileMakerExternalID = drData("FileMakerExternalID")
                            .ProductLineID = drData("ProductLineID")
                            .ProductSeriesID = drData("ProductSeriesID")
                            .ProductSeriesID = drData("ProductSeriesID")
                            .InwardScanTypeID = drData("InwardScanTypeID")
                            .OutwardScanTypeID = drData("OutwardScanTypeID")
                            .StocktakeScanTypeID = drData("StocktakeScanTypeID")
                            .MovementScanTypeID = drData("MovementScanTypeID")
                            .FreeStorageDays = drData("FreeStorageDays")
                            .SerialBatchLength = drData("SerialBatchLength")
                            .StorageProdGroupID = drData("StorageProdGroupID")
                            .DefaultSalesOrderTypeID = drData("DefaultSalesOrderTypeID")
                            .ProductSalesGroupID = drData("ProductSalesGroupID")
                            .ProductFinanceGroupID = drData("ProductFinanceGroupID")
                            .PriorityReleaseFlag = CType(drData("PriorityReleaseFlag"), DBConnector.YesNoType)
                            .IsKitProduct = CType(drData("IsKitProduct"), DBConnector.YesNoType)
                            .IsKitAssembledPrePick = CType(drData("IsKitAssembledPrePick"), DBConnector.YesNoType)
                            .KitDescription = drData("KitDescription").ToString()
                            .WEBBodyText = drData("WEBBodyText").ToString()
                            .CycleCountCategoryID = drData("CycleCountCategoryID")
                            .AcceptableCountVariance = drData("AcceptableCountVariance")
                            .WMSProductID = drData("WMSProductID")
                            .ProductColourObjectID = drData("ProductColourObjectID")
                            .ProductColourObjectID2 = drData("ProductColourObjectID2")
                            .ProductColourObjectID3 = drData("ProductColourObjectID3")
                            .ProductMaterialID = drData("ProductMaterialID")
                            .ProductColourID = drData("ProductColourID")
                            .MFGProgrammingCode = drData("MFGProgrammingCode")
                            .ProductStatsGroupID = drData("ProductStatsGroupID")
                            .IsAccessoryKit = CType(drData("IsAccessoryKit"), DBConnector.YesNoType)
                            .ProductSizeID = drData("ProductSizeID")
                            .ProductStyleID = drData("ProductStyleID")
                            .DepartmentID = drData("DepartmentID")
                            .useMFGProductGrainOrientation = CType(drData("useMFGProductGrainOrientation"), DBConnector.YesNoType)
                            .WeightTowball = drData("WeightTowball")
                            .WeightTare = drData("WeightTare")
                            .WeightLoading = drData("WeightLoading")
                            .IncludeSlipSheet = CType(drData("IncludeSlipSheet"), DBConnector.YesNoType)

                            ' Keeps the prototype flag and traceability rule as they were read,
                            ' separate from the editable properties, so later code can compare
                            ' them with edited values.
                            ._PrevPrototypeFlag = .IsPrototypeFlag
                            ._OrigTraceabilityID = .TraceabilityID

                        End With
                        arProducts.Add(typProduct)
                    Next

                Case DBConnector.TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arProducts
    End Function

#End Region

#Region "  SQL Functions  "

    ''' <summary>
    ''' Builds the full UPDATE for the Product row, including the text columns that are
    ''' language-specific elsewhere. It is used when writing in the default language or when
    ''' multilingual text is display-only. DateCreated, CreatedByID and LastPurchaseCost are not in
    ''' the SET list, so an update keeps their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_Product(ByVal typProduct As cls_Product, ByVal sImageName As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typProduct
                sSQL = " UPDATE [Product] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", [LongDescription] = " & typConnection.dbcConnector.Str2SQL(.LongDescription)
                sSQL = sSQL & ", [ShortDescription] = " & typConnection.dbcConnector.Str2SQL(.ShortDescription)
                sSQL = sSQL & ", [ProductGroupID] = " & .ProductGroupID
                sSQL = sSQL & ", [ProductTypeID] = " & .ProductTypeID
                sSQL = sSQL & ", [DGClassID] = " & .DGClassID
                sSQL = sSQL & ", [DGSubClassID] = " & .DGSubClassID
                sSQL = sSQL & ", [DGPackGroupID] = " & .DGPackGroupID
                sSQL = sSQL & ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", [TraceabilityID] = " & .TraceabilityID
                sSQL = sSQL & ", [NonInventoryItem] = " & .NonInventoryItem
                sSQL = sSQL & ", [NonSaleableItem] = " & .NonSaleableItem
                sSQL = sSQL & ", [BuyItem] = " & .BuyItem
                sSQL = sSQL & ", [MakeItem] = " & .MakeItem
                sSQL = sSQL & ", [SOH_UOMID] = " & .SOH_UOMID
                sSQL = sSQL & ", [Purchase_UOMID] = " & .Purchase_UOMID
                sSQL = sSQL & ", [Storage_UOMID] = " & .Storage_UOMID
                sSQL = sSQL & ", [Sales_UOMID] = " & .Sales_UOMID
                sSQL = sSQL & ", [Shipping_UOMID] = " & .Shipping_UOMID
                sSQL = sSQL & ", [TaxRateID] = " & .TaxRateID
                sSQL = sSQL & ", [PackSize] = " & .PackSize
                sSQL = sSQL & ", [CostPrice] = " & .CostPrice
                sSQL = sSQL & ", [KiloPriced] = " & .KiloPriced
                sSQL = sSQL & ", [FIFOAlertDays] = " & .FIFOAlertDays
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", [Active] = " & .Active
                ' LastUpdated takes the server clock on every update, not the object's value.
                sSQL = sSQL & ", [LastUpdated] = GETDATE() "
                sSQL = sSQL & ", [DGEPGNumber] = " & typConnection.dbcConnector.Str2SQL(.DGEPGNumber)
                sSQL = sSQL & ", [DGPackTypeUOMID] = " & .DGPackTypeUOMID

                ' The image is written only when it changed, as the named parameter. Otherwise the
                ' stored image stays.
                If typProduct._ImageHasChanged Then
                    sSQL = sSQL & ", [ProductImage] = " & sImageName
                End If
                sSQL = sSQL & ", [FlashPoint] = " & .FlashPoint
                sSQL = sSQL & ", [Hazchem] = " & typConnection.dbcConnector.Str2SQL(.Hazchem)
                sSQL = sSQL & ", [SDSEffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.SDSEffectiveDate)
                sSQL = sSQL & ", [IMDGCodePageNo] = " & typConnection.dbcConnector.Str2SQL(.IMDGCodePageNo)
                sSQL = sSQL & ", [ProtectionID] = " & .ProtectionID
                sSQL = sSQL & ", [PoisonSchedule] = " & typConnection.dbcConnector.Str2SQL(.PoisonSchedule)
                sSQL = sSQL & ", [ContainerType] = " & typConnection.dbcConnector.Str2SQL(.ContainerType)
                sSQL = sSQL & ", [SpecificGravity] = " & .SpecificGravity
                sSQL = sSQL & ", [ExciseDutyID] = " & .ExciseDutyID
                sSQL = sSQL & ", [LastCostDate] = " & typConnection.dbcConnector.Date2SQL(.LastCostDate)
                sSQL = sSQL & ", [LastPurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.LastPurchaseDate)
                sSQL = sSQL & ", [LastLabourCost] = " & .LastLabourCost
                sSQL = sSQL & ", [LastOverheadCost] = " & .LastOverheadCost
                sSQL = sSQL & ", [LastMaterialCost] = " & .LastMaterialCost
                sSQL = sSQL & ", [LastExternalProcCost] = " & .LastExternalProcCost
                sSQL = sSQL & ", [LastPackagingCost] = " & .LastPackagingCost
                sSQL = sSQL & ", [LastProductionDate] = " & typConnection.dbcConnector.Date2SQL(.LastProductionDate)
                sSQL = sSQL & ", [LastLandedCost] = " & .LastLandedCost
                sSQL = sSQL & ", [FormulaID] = " & .FormulaID
                sSQL = sSQL & ", [CustomerID] = " & .CustomerID
                sSQL = sSQL & ", [AlwaysPackaged] = " & .AlwaysPackaged
                sSQL = sSQL & ", [ShelfLifeInterval] = " & .ShelfLifeInterval
                sSQL = sSQL & ", [ShelfLifeIntervalID] = " & .ShelfLifeIntervalID
                sSQL = sSQL & ", [MfgDateRequired] = " & .MfgDateRequired
                sSQL = sSQL & ", [Wastage] = " & .Wastage
                sSQL = sSQL & ", [RcptTestInterval] = " & .RcptTestInterval
                sSQL = sSQL & ", [RcptTestIntervalID] = " & .RcptTestIntervalID
                sSQL = sSQL & ", [LastRcptTestDate] = " & typConnection.dbcConnector.Date2SQL(.LastRcptTestDate)
                sSQL = sSQL & ", [COARequired] = " & .COARequired
                sSQL = sSQL & ", [MandQARelease] = " & .MandQARelease
                sSQL = sSQL & ", [ReceiptQuSetID] = " & .ReceiptQuSetID
                sSQL = sSQL & ", [CompletionQuSetID] = " & .CompletionQuSetID
                sSQL = sSQL & ", [DespatchQuSetID] = " & .DespatchQuSetID
                sSQL = sSQL & ", [BatchStartQuSetID] = " & .BatchStartQuSetID
                sSQL = sSQL & ", [BatchFinishQuSetID] = " & .BatchFinishQuSetID
                sSQL = sSQL & ", [BatchIntervalQuSetID] = " & .BatchIntervalQuSetID
                sSQL = sSQL & ", [ShiftStartQuSetID] = " & .ShiftStartQuSetID
                sSQL = sSQL & ", [ShiftFinishQuSetID] = " & .ShiftFinishQuSetID
                sSQL = sSQL & ", [BatchIssueQuSetID] = " & .BatchIssueQuSetID
                sSQL = sSQL & ", [NoMixedPackages] = " & .NoMixedPackages
                sSQL = sSQL & ", [QATestInterval] = " & .QATestInterval
                sSQL = sSQL & ", [PurchaserID] = " & .PurchaserID
                sSQL = sSQL & ", [CostMethodID] = " & .CostMethodID
                sSQL = sSQL & ", [PackagePrefixID] = " & .PackagePrefixID
                sSQL = sSQL & ", [ServingSize] = " & .ServingSize
                sSQL = sSQL & ", [PosRelDateFormatID] = " & .PosRelDateFormatID
                sSQL = sSQL & ", [IsPrototypeFlag] = " & .IsPrototypeFlag
                sSQL = sSQL & ", [PurchasingOfficerID] = " & .PurchasingOfficerID
                sSQL = sSQL & ", [PurchasingMethodID] = " & .PurchasingMethodID
                sSQL = sSQL & ", [ReplenishMethodID] = " & .ReplenishMethodID
                sSQL = sSQL & ", [SundryItem] = " & .SundryItem
                ' UpdatedByID always records the current user, not the object's own UpdatedByID.
                sSQL = sSQL & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", [SalesNotes] = " & typConnection.dbcConnector.Str2SQL(.SalesNotes)
                sSQL = sSQL & ", [SalesDescription] = " & typConnection.dbcConnector.Str2SQL(.SalesDescription)
                sSQL = sSQL & ", [FileMakerExternalID] = " & .FileMakerExternalID
                sSQL = sSQL & ", [ProductLineID] = " & .ProductLineID
                sSQL = sSQL & ", [ProductSeriesID] = " & .ProductSeriesID
                sSQL = sSQL & ", [InwardScanTypeID] = " & .InwardScanTypeID
                sSQL = sSQL & ", [OutwardScanTypeID] = " & .OutwardScanTypeID
                sSQL = sSQL & ", [StocktakeScanTypeID] = " & .StocktakeScanTypeID
                sSQL = sSQL & ", [MovementScanTypeID] = " & .MovementScanTypeID
                sSQL = sSQL & ", [FreeStorageDays] = " & .FreeStorageDays
                sSQL = sSQL & ", [SerialBatchLength] = " & .SerialBatchLength
                sSQL = sSQL & ", [StorageProdGroupID] = " & .StorageProdGroupID
                sSQL = sSQL & ", [DefaultSalesOrderTypeID] = " & .DefaultSalesOrderTypeID
                sSQL = sSQL & ", [ProductSalesGroupID] = " & .ProductSalesGroupID
                sSQL = sSQL & ", [ProductFinanceGroupID] = " & .ProductFinanceGroupID
                sSQL = sSQL & ", [PriorityReleaseFlag] = " & .PriorityReleaseFlag
                sSQL = sSQL & ", [IsKitProduct] = " & .IsKitProduct
                sSQL = sSQL & ", [IsKitAssembledPrePick] = " & .IsKitAssembledPrePick
                sSQL = sSQL & ", [KitDescription] = " & typConnection.dbcConnector.Str2SQL(.KitDescription)
                sSQL = sSQL & ", [WEBBodyText] = " & typConnection.dbcConnector.Str2SQL(.WEBBodyText)
                sSQL = sSQL & ", [CycleCountCategoryID] = " & .CycleCountCategoryID
                sSQL = sSQL & ", [AcceptableCountVariance] = " & .AcceptableCountVariance
                sSQL = sSQL & ", [WMSProductID] = " & .WMSProductID
                sSQL = sSQL & ", [ProductColourObjectID] = " & .ProductColourObjectID
                sSQL = sSQL & ", [ProductColourObjectID2] = " & .ProductColourObjectID2
                sSQL = sSQL & ", [ProductColourObjectID3] = " & .ProductColourObjectID3
                sSQL = sSQL & ", [ProductMaterialID] = " & .ProductMaterialID
                sSQL = sSQL & ", [ProductColourID] = " & .ProductColourID
                sSQL = sSQL & ", [MFGProgrammingCode] = " & typConnection.dbcConnector.Str2SQL(.MFGProgrammingCode)
                sSQL = sSQL & ", [ProductStatsGroupID] = " & .ProductStatsGroupID
                sSQL = sSQL & ", [IsAccessoryKit] = " & .IsAccessoryKit
                sSQL = sSQL & ", [ProductSizeID] = " & .ProductSizeID
                sSQL = sSQL & ", [ProductStyleID] = " & .ProductStyleID
                sSQL = sSQL & ", [DepartmentID] = " & .DepartmentID
                sSQL = sSQL & ", [useMFGProductGrainOrientation] = " & .useMFGProductGrainOrientation
                sSQL = sSQL & ", [WeightTowball] = " & .WeightTowball
                sSQL = sSQL & ", [WeightTare] = " & .WeightTare
                sSQL = sSQL & ", [WeightLoading] = " & .WeightLoading
                sSQL = sSQL & ", [IncludeSlipSheet] = " & .IncludeSlipSheet
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            ' On a build failure, the returned text is a call to LogCriticalError, so the caller's
            ' batch logs the failure rather than running a half-built UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The same UPDATE as GetSQL_Update_Product without Code, LongDescription, ShortDescription,
    ''' DGShippingDesc and Notes, which Update_Product_ML writes for the current language instead.
    ''' SalesNotes and SalesDescription are still written to Product here.
    ''' </summary>
    Public Shared Function GetSQL_Update_Product_NonML(ByVal typProduct As cls_Product, ByVal sImageName As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typProduct
                sSQL = " UPDATE [Product] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [ProductGroupID] = " & .ProductGroupID
                sSQL = sSQL & ", [ProductTypeID] = " & .ProductTypeID
                sSQL = sSQL & ", [DGClassID] = " & .DGClassID
                sSQL = sSQL & ", [DGSubClassID] = " & .DGSubClassID
                sSQL = sSQL & ", [DGPackGroupID] = " & .DGPackGroupID
                sSQL = sSQL & ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", [TraceabilityID] = " & .TraceabilityID
                sSQL = sSQL & ", [NonInventoryItem] = " & .NonInventoryItem
                sSQL = sSQL & ", [NonSaleableItem] = " & .NonSaleableItem
                sSQL = sSQL & ", [BuyItem] = " & .BuyItem
                sSQL = sSQL & ", [MakeItem] = " & .MakeItem
                sSQL = sSQL & ", [SOH_UOMID] = " & .SOH_UOMID
                sSQL = sSQL & ", [Purchase_UOMID] = " & .Purchase_UOMID
                sSQL = sSQL & ", [Storage_UOMID] = " & .Storage_UOMID
                sSQL = sSQL & ", [Sales_UOMID] = " & .Sales_UOMID
                sSQL = sSQL & ", [Shipping_UOMID] = " & .Shipping_UOMID
                sSQL = sSQL & ", [TaxRateID] = " & .TaxRateID
                sSQL = sSQL & ", [PackSize] = " & .PackSize
                sSQL = sSQL & ", [CostPrice] = " & .CostPrice
                sSQL = sSQL & ", [KiloPriced] = " & .KiloPriced
                sSQL = sSQL & ", [FIFOAlertDays] = " & .FIFOAlertDays
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [DGEPGNumber] = " & typConnection.dbcConnector.Str2SQL(.DGEPGNumber)
                sSQL = sSQL & ", [DGPackTypeUOMID] = " & .DGPackTypeUOMID
                sSQL = sSQL & ", [LastUpdated] = GETDATE() "
                If typProduct._ImageHasChanged Then
                    sSQL = sSQL & ", [ProductImage] = " & sImageName
                End If
                sSQL = sSQL & ", [FlashPoint] = " & .FlashPoint
                sSQL = sSQL & ", [Hazchem] = " & typConnection.dbcConnector.Str2SQL(.Hazchem)
                sSQL = sSQL & ", [SDSEffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.SDSEffectiveDate)
                sSQL = sSQL & ", [IMDGCodePageNo] = " & typConnection.dbcConnector.Str2SQL(.IMDGCodePageNo)
                sSQL = sSQL & ", [ProtectionID] = " & .ProtectionID
                sSQL = sSQL & ", [PoisonSchedule] = " & typConnection.dbcConnector.Str2SQL(.PoisonSchedule)
                sSQL = sSQL & ", [ContainerType] = " & typConnection.dbcConnector.Str2SQL(.ContainerType)
                sSQL = sSQL & ", [SpecificGravity] = " & .SpecificGravity
                sSQL = sSQL & ", [ExciseDutyID] = " & .ExciseDutyID
                sSQL = sSQL & ", [LastCostDate] = " & typConnection.dbcConnector.Date2SQL(.LastCostDate)
                sSQL = sSQL & ", [LastPurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.LastPurchaseDate)
                sSQL = sSQL & ", [LastLabourCost] = " & .LastLabourCost
                sSQL = sSQL & ", [LastOverheadCost] = " & .LastOverheadCost
                sSQL = sSQL & ", [LastMaterialCost] = " & .LastMaterialCost
                sSQL = sSQL & ", [LastExternalProcCost] = " & .LastExternalProcCost
                sSQL = sSQL & ", [LastPackagingCost] = " & .LastPackagingCost
                sSQL = sSQL & ", [LastProductionDate] = " & typConnection.dbcConnector.Date2SQL(.LastProductionDate)
                sSQL = sSQL & ", [LastLandedCost] = " & .LastLandedCost
                sSQL = sSQL & ", [FormulaID] = " & .FormulaID
                sSQL = sSQL & ", [CustomerID] = " & .CustomerID
                sSQL = sSQL & ", [AlwaysPackaged] = " & .AlwaysPackaged
                sSQL = sSQL & ", [ShelfLifeInterval] = " & .ShelfLifeInterval
                sSQL = sSQL & ", [ShelfLifeIntervalID] = " & .ShelfLifeIntervalID
                sSQL = sSQL & ", [MfgDateRequired] = " & .MfgDateRequired
                sSQL = sSQL & ", [Wastage] = " & .Wastage
                sSQL = sSQL & ", [RcptTestInterval] = " & .RcptTestInterval
                sSQL = sSQL & ", [RcptTestIntervalID] = " & .RcptTestIntervalID
                sSQL = sSQL & ", [LastRcptTestDate] = " & typConnection.dbcConnector.Date2SQL(.LastRcptTestDate)
                sSQL = sSQL & ", [COARequired] = " & .COARequired
                sSQL = sSQL & ", [MandQARelease] = " & .MandQARelease
                sSQL = sSQL & ", [ReceiptQuSetID] = " & .ReceiptQuSetID
                sSQL = sSQL & ", [CompletionQuSetID] = " & .CompletionQuSetID
                sSQL = sSQL & ", [DespatchQuSetID] = " & .DespatchQuSetID
                sSQL = sSQL & ", [BatchStartQuSetID] = " & .BatchStartQuSetID
                sSQL = sSQL & ", [BatchFinishQuSetID] = " & .BatchFinishQuSetID
                sSQL = sSQL & ", [BatchIntervalQuSetID] = " & .BatchIntervalQuSetID
                sSQL = sSQL & ", [ShiftStartQuSetID] = " & .ShiftStartQuSetID
                sSQL = sSQL & ", [ShiftFinishQuSetID] = " & .ShiftFinishQuSetID
                sSQL = sSQL & ", [BatchIssueQuSetID] = " & .BatchIssueQuSetID
                sSQL = sSQL & ", [NoMixedPackages] = " & .NoMixedPackages
                sSQL = sSQL & ", [QATestInterval] = " & .QATestInterval
                sSQL = sSQL & ", [PurchaserID] = " & .PurchaserID
                sSQL = sSQL & ", [CostMethodID] = " & .CostMethodID
                sSQL = sSQL & ", [PackagePrefixID] = " & .PackagePrefixID
                sSQL = sSQL & ", [ServingSize] = " & .ServingSize
                sSQL = sSQL & ", [PosRelDateFormatID] = " & .PosRelDateFormatID
                sSQL = sSQL & ", [IsPrototypeFlag] = " & .IsPrototypeFlag
                sSQL = sSQL & ", [PurchasingOfficerID] = " & .PurchasingOfficerID
                sSQL = sSQL & ", [PurchasingMethodID] = " & .PurchasingMethodID
                sSQL = sSQL & ", [ReplenishMethodID] = " & .ReplenishMethodID
                sSQL = sSQL & ", [SundryItem] = " & .SundryItem
                sSQL = sSQL & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", [SalesNotes] = " & typConnection.dbcConnector.Str2SQL(.SalesNotes)
                sSQL = sSQL & ", [SalesDescription] = " & typConnection.dbcConnector.Str2SQL(.SalesDescription)
                sSQL = sSQL & ", [FileMakerExternalID] = " & .FileMakerExternalID
                sSQL = sSQL & ", [ProductLineID] = " & .ProductLineID
                sSQL = sSQL & ", [ProductSeriesID] = " & .ProductSeriesID
                sSQL = sSQL & ", [InwardScanTypeID] = " & .InwardScanTypeID
                sSQL = sSQL & ", [OutwardScanTypeID] = " & .OutwardScanTypeID
                sSQL = sSQL & ", [StocktakeScanTypeID] = " & .StocktakeScanTypeID
                sSQL = sSQL & ", [MovementScanTypeID] = " & .MovementScanTypeID
                sSQL = sSQL & ", [FreeStorageDays] = " & .FreeStorageDays
                sSQL = sSQL & ", [SerialBatchLength] = " & .SerialBatchLength
                sSQL = sSQL & ", [StorageProdGroupID] = " & .StorageProdGroupID
                sSQL = sSQL & ", [DefaultSalesOrderTypeID] = " & .DefaultSalesOrderTypeID
                sSQL = sSQL & ", [ProductSalesGroupID] = " & .ProductSalesGroupID
                sSQL = sSQL & ", [ProductFinanceGroupID] = " & .ProductFinanceGroupID
                sSQL = sSQL & ", [PriorityReleaseFlag] = " & .PriorityReleaseFlag
                sSQL = sSQL & ", [IsKitProduct] = " & .IsKitProduct
                sSQL = sSQL & ", [IsKitAssembledPrePick] = " & .IsKitAssembledPrePick
                sSQL = sSQL & ", [KitDescription] = " & typConnection.dbcConnector.Str2SQL(.KitDescription)
                sSQL = sSQL & ", [WEBBodyText] = " & typConnection.dbcConnector.Str2SQL(.WEBBodyText)
                sSQL = sSQL & ", [CycleCountCategoryID] = " & .CycleCountCategoryID
                sSQL = sSQL & ", [AcceptableCountVariance] = " & .AcceptableCountVariance
                sSQL = sSQL & ", [WMSProductID] = " & .WMSProductID
                sSQL = sSQL & ", [ProductColourObjectID] = " & .ProductColourObjectID
                sSQL = sSQL & ", [ProductColourObjectID2] = " & .ProductColourObjectID2
                sSQL = sSQL & ", [ProductColourObjectID3] = " & .ProductColourObjectID3
                sSQL = sSQL & ", [ProductMaterialID] = " & .ProductMaterialID
                sSQL = sSQL & ", [ProductColourID] = " & .ProductColourID
                sSQL = sSQL & ", [MFGProgrammingCode] = " & typConnection.dbcConnector.Str2SQL(.MFGProgrammingCode)
                sSQL = sSQL & ", [ProductStatsGroupID] = " & .ProductStatsGroupID
                sSQL = sSQL & ", [IsAccessoryKit] = " & .IsAccessoryKit
                sSQL = sSQL & ", [ProductSizeID] = " & .ProductSizeID
                sSQL = sSQL & ", [ProductStyleID] = " & .ProductStyleID
                sSQL = sSQL & ", [DepartmentID] = " & .DepartmentID
                sSQL = sSQL & ", [useMFGProductGrainOrientation] = " & .useMFGProductGrainOrientation
                sSQL = sSQL & ", [WeightTowball] = " & .WeightTowball
                sSQL = sSQL & ", [WeightTare] = " & .WeightTare
                sSQL = sSQL & ", [WeightLoading] = " & .WeightLoading
                sSQL = sSQL & ", [IncludeSlipSheet] = " & .IncludeSlipSheet
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for a new Product row, optionally prefixed by the code-generation SQL. The
    ''' column list and the VALUES list must stay in the same order. That order differs from the
    ''' update builders around the QuSet columns, so a column added to one list must go at the same
    ''' position in the other.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Product(ByVal typProduct As cls_Product, ByVal sImageName As String, ByVal AutoIncrementFileMakerID As Boolean, ByVal typConnection As clsConnectionVars, ByVal sProductCodeSQL As String) As String
        Dim sSQL As String = ""
        Try

            With typProduct
                If sProductCodeSQL <> "" Then sSQL = sSQL & sProductCodeSQL & vbNewLine

                ' @FileMakerID is declared in every batch. With auto-numbering it is one more than
                ' the highest existing FileMakerExternalID: a table whose highest is 41 gives 42,
                ' and an empty table gives 1.
                sSQL = sSQL & " DECLARE @FileMakerID BIGINT " & vbNewLine
                If AutoIncrementFileMakerID Then
                    sSQL = sSQL & " SET @FileMakerID = ISNULL((SELECT MAX(FileMakerExternalID) FROM [Product]),0) + 1 " & vbNewLine
                Else
                    ' Without auto-numbering, the product's FileMakerExternalID goes in unchanged,
                    ' 0 included.
                    sSQL = sSQL & " SET @FileMakerID = " & .FileMakerExternalID.ToString & vbNewLine
                End If
                sSQL = sSQL & " " & vbNewLine

                sSQL = sSQL & " INSERT INTO [Product] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [PrincipalID] "
                sSQL = sSQL & ", [Code] "
                sSQL = sSQL & ", [LongDescription] "
                sSQL = sSQL & ", [ShortDescription] "
                sSQL = sSQL & ", [ProductGroupID] "
                sSQL = sSQL & ", [ProductTypeID] "
                sSQL = sSQL & ", [DGClassID] "
                sSQL = sSQL & ", [DGSubClassID]"
                sSQL = sSQL & ", [DGPackGroupID] "
                sSQL = sSQL & ", [DGShippingDesc] "
                sSQL = sSQL & ", [DGUNIDNumber] "
                sSQL = sSQL & ", [TraceabilityID] "
                sSQL = sSQL & ", [NonInventoryItem] "
                sSQL = sSQL & ", [NonSaleableItem] "
                sSQL = sSQL & ", [BuyItem] "
                sSQL = sSQL & ", [MakeItem] "
                sSQL = sSQL & ", [SOH_UOMID] "
                sSQL = sSQL & ", [Purchase_UOMID] "
                sSQL = sSQL & ", [Storage_UOMID] "
                sSQL = sSQL & ", [Sales_UOMID] "
                sSQL = sSQL & ", [Shipping_UOMID] "
                sSQL = sSQL & ", [TaxRateID] "
                sSQL = sSQL & ", [PackSize] "
                sSQL = sSQL & ", [CostPrice] "
                sSQL = sSQL & ", [KiloPriced] "
                sSQL = sSQL & ", [FIFOAlertDays] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [DGEPGNumber] "
                sSQL = sSQL & ", [DGPackTypeUOMID] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [ProductImage] "
                sSQL = sSQL & ", [FlashPoint] "
                sSQL = sSQL & ", [Hazchem] "
                sSQL = sSQL & ", [SDSEffectiveDate] "
                sSQL = sSQL & ", [IMDGCodePageNo] "
                sSQL = sSQL & ", [ProtectionID] "
                sSQL = sSQL & ", [PoisonSchedule] "
                sSQL = sSQL & ", [ContainerType] "
                sSQL = sSQL & ", [SpecificGravity] "
                sSQL = sSQL & ", [ExciseDutyID] "
                sSQL = sSQL & ", [LastCostDate] "
                sSQL = sSQL & ", [LastPurchaseCost] "
                sSQL = sSQL & ", [LastPurchaseDate] "
                sSQL = sSQL & ", [LastLabourCost] "
                sSQL = sSQL & ", [LastOverheadCost] "
                sSQL = sSQL & ", [LastMaterialCost] "
                sSQL = sSQL & ", [LastExternalProcCost] "
                sSQL = sSQL & ", [LastPackagingCost] "
                sSQL = sSQL & ", [LastProductionDate] "
                sSQL = sSQL & ", [LastLandedCost] "
                sSQL = sSQL & ", [FormulaID] "
                sSQL = sSQL & ", [CustomerID] "
                sSQL = sSQL & ", [AlwaysPackaged] "
                sSQL = sSQL & ", [ShelfLifeInterval] "
                sSQL = sSQL & ", [ShelfLifeIntervalID] "
                sSQL = sSQL & ", [MfgDateRequired] "
                sSQL = sSQL & ", [Wastage] "
                sSQL = sSQL & ", [RcptTestInterval] "
                sSQL = sSQL & ", [RcptTestIntervalID] "
                sSQL = sSQL & ", [LastRcptTestDate] "
                sSQL = sSQL & ", [COARequired] "
                sSQL = sSQL & ", [MandQARelease] "
                sSQL = sSQL & ", [ReceiptQuSetID] "
                sSQL = sSQL & ", [CompletionQuSetID] "
                sSQL = sSQL & ", [DespatchQuSetID] "
                sSQL = sSQL & ", [NoMixedPackages] "
                sSQL = sSQL & ", [QATestInterval] "
                sSQL = sSQL & ", [PurchaserID] "
                sSQL = sSQL & ", [CostMethodID] "
                sSQL = sSQL & ", [PackagePrefixID] "
                sSQL = sSQL & ", [BatchStartQuSetID] "
                sSQL = sSQL & ", [BatchFinishQuSetID] "
                sSQL = sSQL & ", [BatchIntervalQuSetID] "
                sSQL = sSQL & ", [ShiftStartQuSetID] "
                sSQL = sSQL & ", [ShiftFinishQuSetID] "
                sSQL = sSQL & ", [BatchIssueQuSetID] "
                sSQL = sSQL & ", [ServingSize] "
                sSQL = sSQL & ", [PosRelDateFormatID] "
                sSQL = sSQL & ", [IsPrototypeFlag] "
                sSQL = sSQL & ", [PurchasingOfficerID] "
                sSQL = sSQL & ", [PurchasingMethodID] "
                sSQL = sSQL & ", [ReplenishMethodID] "
                sSQL = sSQL & ", [SundryItem] "
                sSQL = sSQL & ", [CreatedByID] "
                sSQL = sSQL & ", [UpdatedByID] "
                sSQL = sSQL & ", [SalesNotes] "
                sSQL = sSQL & ", [SalesDescription] "
                sSQL = sSQL & ", [FileMakerExternalID] "
                sSQL = sSQL & ", [ProductLineID] "
                sSQL = sSQL & ", [ProductSeriesID] "
                sSQL = sSQL & ", [InwardScanTypeID] "
                sSQL = sSQL & ", [OutwardScanTypeID] "
                sSQL = sSQL & ", [StocktakeScanTypeID] "
                sSQL = sSQL & ", [MovementScanTypeID] "
                sSQL = sSQL & ", [FreeStorageDays] "
                sSQL = sSQL & ", [SerialBatchLength] "
                sSQL = sSQL & ", [StorageProdGroupID] "
                sSQL = sSQL & ", [DefaultSalesOrderTypeID] "
                sSQL = sSQL & ", [ProductSalesGroupID] "
                sSQL = sSQL & ", [ProductFinanceGroupID] "
                sSQL = sSQL & ", [PriorityReleaseFlag] "
                sSQL = sSQL & ", [IsKitProduct] "
                sSQL = sSQL & ", [IsKitAssembledPrePick] "
                sSQL = sSQL & ", [KitDescription] "
                sSQL = sSQL & ", [WEBBodyText] "
                sSQL = sSQL & ", [CycleCountCategoryID] "
                sSQL = sSQL & ", [AcceptableCountVariance] "
                sSQL = sSQL & ", [WMSProductID] "
                sSQL = sSQL & ", [ProductColourObjectID] "
                sSQL = sSQL & ", [ProductColourObjectID2] "
                sSQL = sSQL & ", [ProductColourObjectID3] "
                sSQL = sSQL & ", [ProductMaterialID] "
                sSQL = sSQL & ", [ProductColourID] "
                sSQL = sSQL & ", [MFGProgrammingCode] "
                sSQL = sSQL & ", [ProductStatsGroupID] "
                sSQL = sSQL & ", [IsAccessoryKit] "
                sSQL = sSQL & ", [ProductSizeID] "
                sSQL = sSQL & ", [ProductStyleID] "
                sSQL = sSQL & ", [DepartmentID] "
                sSQL = sSQL & ", [useMFGProductGrainOrientation] "
                sSQL = sSQL & ", [WeightTowball] "
                sSQL = sSQL & ", [WeightTare] "
                sSQL = sSQL & ", [WeightLoading] "
                sSQL = sSQL & ", [IncludeSlipSheet] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .PrincipalID
                ' A non-empty prefix means @ProductCode was declared and set above, so the
                ' generated code is inserted in place of the product's own code.
                If sProductCodeSQL <> "" Then
                    sSQL = sSQL & ", @ProductCode "
                Else
                    sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Code)
                End If
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.LongDescription)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ShortDescription)
                sSQL = sSQL & ", " & .ProductGroupID
                sSQL = sSQL & ", " & .ProductTypeID
                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & .DGSubClassID
                sSQL = sSQL & ", " & .DGPackGroupID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", " & .TraceabilityID
                sSQL = sSQL & ", " & .NonInventoryItem
                sSQL = sSQL & ", " & .NonSaleableItem
                sSQL = sSQL & ", " & .BuyItem
                sSQL = sSQL & ", " & .MakeItem
                sSQL = sSQL & ", " & .SOH_UOMID
                sSQL = sSQL & ", " & .Purchase_UOMID
                sSQL = sSQL & ", " & .Storage_UOMID
                sSQL = sSQL & ", " & .Sales_UOMID
                sSQL = sSQL & ", " & .Shipping_UOMID
                sSQL = sSQL & ", " & .TaxRateID
                sSQL = sSQL & ", " & .PackSize
                sSQL = sSQL & ", " & .CostPrice
                sSQL = sSQL & ", " & .KiloPriced
                sSQL = sSQL & ", " & .FIFOAlertDays
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGEPGNumber)
                sSQL = sSQL & ", " & .DGPackTypeUOMID
                ' DateCreated and LastUpdated both take the server time, and CreatedByID and
                ' UpdatedByID below both take the current user.
                sSQL = sSQL & ", GETDATE() "
                sSQL = sSQL & ", GETDATE() "
                ' Either the image parameter name or the literal NULL, as chosen by InsertProduct.
                sSQL = sSQL & ", " & sImageName
                sSQL = sSQL & ", " & .FlashPoint
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Hazchem)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.SDSEffectiveDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.IMDGCodePageNo)
                sSQL = sSQL & ", " & .ProtectionID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PoisonSchedule)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ContainerType)
                sSQL = sSQL & ", " & .SpecificGravity
                sSQL = sSQL & ", " & .ExciseDutyID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastCostDate)
                sSQL = sSQL & ", " & .LastPurchaseCost
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastPurchaseDate)
                sSQL = sSQL & ", " & .LastLabourCost
                sSQL = sSQL & ", " & .LastOverheadCost
                sSQL = sSQL & ", " & .LastMaterialCost
                sSQL = sSQL & ", " & .LastExternalProcCost
                sSQL = sSQL & ", " & .LastPackagingCost
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastProductionDate)
                sSQL = sSQL & ", " & .LastLandedCost
                sSQL = sSQL & ", " & .FormulaID
                sSQL = sSQL & ", " & .CustomerID
                sSQL = sSQL & ", " & .AlwaysPackaged
                sSQL = sSQL & ", " & .ShelfLifeInterval
                sSQL = sSQL & ", " & .ShelfLifeIntervalID
                sSQL = sSQL & ", " & .MfgDateRequired
                sSQL = sSQL & ", " & .Wastage
                sSQL = sSQL & ", " & .RcptTestInterval
                sSQL = sSQL & ", " & .RcptTestIntervalID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastRcptTestDate)
                sSQL = sSQL & ", " & .COARequired
                sSQL = sSQL & ", " & .MandQARelease
                sSQL = sSQL & ", " & .ReceiptQuSetID
                sSQL = sSQL & ", " & .CompletionQuSetID
                sSQL = sSQL & ", " & .DespatchQuSetID
                sSQL = sSQL & ", " & .NoMixedPackages
                sSQL = sSQL & ", " & .QATestInterval
                sSQL = sSQL & ", " & .PurchaserID
                sSQL = sSQL & ", " & .CostMethodID
                sSQL = sSQL & ", " & .PackagePrefixID
                sSQL = sSQL & ", " & .BatchStartQuSetID
                sSQL = sSQL & ", " & .BatchFinishQuSetID
                sSQL = sSQL & ", " & .BatchIntervalQuSetID
                sSQL = sSQL & ", " & .ShiftStartQuSetID
                sSQL = sSQL & ", " & .ShiftFinishQuSetID
                sSQL = sSQL & ", " & .BatchIssueQuSetID
                sSQL = sSQL & ", " & .ServingSize
                sSQL = sSQL & ", " & .PosRelDateFormatID
                sSQL = sSQL & ", " & .IsPrototypeFlag
                sSQL = sSQL & ", " & .PurchasingOfficerID
                sSQL = sSQL & ", " & .PurchasingMethodID
                sSQL = sSQL & ", " & .ReplenishMethodID
                sSQL = sSQL & ", " & .SundryItem
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SalesNotes)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SalesDescription)
                ' Takes @FileMakerID from the batch header, whichever way it was set.
                sSQL = sSQL & ", @FileMakerID "
                sSQL = sSQL & ", " & .ProductLineID
                sSQL = sSQL & ", " & .ProductSeriesID
                sSQL = sSQL & ", " & .InwardScanTypeID
                sSQL = sSQL & ", " & .OutwardScanTypeID
                sSQL = sSQL & ", " & .StocktakeScanTypeID
                sSQL = sSQL & ", " & .MovementScanTypeID
                sSQL = sSQL & ", " & .FreeStorageDays
                sSQL = sSQL & ", " & .SerialBatchLength
                sSQL = sSQL & ", " & .StorageProdGroupID
                sSQL = sSQL & ", " & .DefaultSalesOrderTypeID
                sSQL = sSQL & ", " & .ProductSalesGroupID
                sSQL = sSQL & ", " & .ProductFinanceGroupID
                sSQL = sSQL & ", " & .PriorityReleaseFlag
                sSQL = sSQL & ", " & .IsKitProduct
                sSQL = sSQL & ", " & .IsKitAssembledPrePick
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.KitDescription)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.WEBBodyText)
                sSQL = sSQL & ", " & .CycleCountCategoryID
                sSQL = sSQL & ", " & .AcceptableCountVariance
                sSQL = sSQL & ", " & .WMSProductID
                sSQL = sSQL & ", " & .ProductColourObjectID
                sSQL = sSQL & ", " & .ProductColourObjectID2
                sSQL = sSQL & ", " & .ProductColourObjectID3
                sSQL = sSQL & ", " & .ProductMaterialID
                sSQL = sSQL & ", " & .ProductColourID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.MFGProgrammingCode)
                sSQL = sSQL & ", " & .ProductStatsGroupID
                sSQL = sSQL & ", " & .IsAccessoryKit
                sSQL = sSQL & ", " & .ProductSizeID
                sSQL = sSQL & ", " & .ProductStyleID
                sSQL = sSQL & ", " & .DepartmentID
                sSQL = sSQL & ", " & .useMFGProductGrainOrientation
                sSQL = sSQL & ", " & .WeightTowball
                sSQL = sSQL & ", " & .WeightTare
                sSQL = sSQL & ", " & .WeightLoading
                sSQL = sSQL & ", " & .IncludeSlipSheet
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the product select used by all loaders. Language-dependent text columns come from
    ''' GetSQL_MLField over Product and Product_ML, and the rest come from Product. The select is
    ''' wrapped as a derived table aliased [Product], so sCondition, which must be empty or start
    ''' with WHERE, filters on the resolved column names.
    ''' </summary>
    Public Shared Function GetSQL_Product(ByVal typConnection As clsConnectionVars, ByVal sCondition As String, Optional ByVal bGetImage As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            Dim dbConnection As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            'Added the LEFT OUTER JOIN to the 2nd select because we want all
            'products to come up no matter what.
            sSQL = " SELECT * FROM ("
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "   [Product].[ID] "
            sSQL = sSQL & " , [Product].[PrincipalID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "Code")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "LongDescription")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ShortDescription")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "Product", "Product_ML", "Notes")
            sSQL = sSQL & ", [Product].[ProductGroupID] "
            sSQL = sSQL & ", [Product].[ProductTypeID] "
            sSQL = sSQL & ", [Product].[DGClassID] "
            sSQL = sSQL & ", [Product].[DGSubClassID] "
            sSQL = sSQL & ", [Product].[DGPackGroupID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc")
            sSQL = sSQL & ", [Product].[DGUNIDNumber] "
            sSQL = sSQL & ", [Product].[TraceabilityID] "
            sSQL = sSQL & ", [Product].[NonInventoryItem] "
            sSQL = sSQL & ", [Product].[NonSaleableItem] "
            sSQL = sSQL & ", [Product].[BuyItem] "
            sSQL = sSQL & ", [Product].[MakeItem] "
            sSQL = sSQL & ", [Product].[SOH_UOMID] "
            sSQL = sSQL & ", [Product].[Purchase_UOMID] "
            sSQL = sSQL & ", [Product].[Storage_UOMID] "
            sSQL = sSQL & ", [Product].[Sales_UOMID] "
            sSQL = sSQL & ", [Product].[Shipping_UOMID] "
            sSQL = sSQL & ", [Product].[TaxRateID] "
            sSQL = sSQL & ", [Product].[PackSize] "
            sSQL = sSQL & ", [Product].[CostPrice] "
            sSQL = sSQL & ", [Product].[KiloPriced] "
            sSQL = sSQL & ", [Product].[FIFOAlertDays] "
            sSQL = sSQL & ", [Product].[Active] "
            sSQL = sSQL & ", [Product].[DateCreated] "
            sSQL = sSQL & ", [Product].[LastUpdated] "
            sSQL = sSQL & ", [Product].[DGEPGNumber] "
            sSQL = sSQL & ", [Product].[DGPackTypeUOMID] "
            sSQL = sSQL & ", [Product].[FlashPoint] "
            sSQL = sSQL & ", [Product].[Hazchem] "
            sSQL = sSQL & ", [Product].[SDSEffectiveDate] "
            sSQL = sSQL & ", [Product].[IMDGCodePageNo] "
            sSQL = sSQL & ", [Product].[ProtectionID] "
            sSQL = sSQL & ", [Product].[PoisonSchedule] "
            sSQL = sSQL & ", [Product].[ContainerType] "
            sSQL = sSQL & ", [Product].[SpecificGravity] "
            sSQL = sSQL & ", [Product].[ExciseDutyID] "
            sSQL = sSQL & ", [Product].[LastCostDate] "
            sSQL = sSQL & ", [Product].[LastPurchaseCost] "
            sSQL = sSQL & ", [Product].[LastPurchaseDate] "
            sSQL = sSQL & ", [Product].[LastLabourCost] "
            sSQL = sSQL & ", [Product].[LastOverheadCost] "
            sSQL = sSQL & ", [Product].[LastMaterialCost] "
            sSQL = sSQL & ", [Product].[LastExternalProcCost] "
            sSQL = sSQL & ", [Product].[LastPackagingCost] "
            sSQL = sSQL & ", [Product].[LastProductionDate] "
            sSQL = sSQL & ", [Product].[LastLandedCost] "
            sSQL = sSQL & ", [Product].[FormulaID] "
            sSQL = sSQL & ", [Product].[CustomerID] "
            sSQL = sSQL & ", [Product].[AlwaysPackaged] "
            sSQL = sSQL & ", [Product].[ShelfLifeInterval] "
            sSQL = sSQL & ", [Product].[ShelfLifeIntervalID] "
            sSQL = sSQL & ", [Product].[MfgDateRequired] "
            sSQL = sSQL & ", [Product].[Wastage] "
            sSQL = sSQL & ", [Product].[RcptTestInterval] "
            sSQL = sSQL & ", [Product].[RcptTestIntervalID] "
            sSQL = sSQL & ", [Product].[LastRcptTestDate] "
            sSQL = sSQL & ", [Product].[COARequired] "
            sSQL = sSQL & ", [Product].[MandQARelease] "
            sSQL = sSQL & ", [Product].[ReceiptQuSetID] "
            sSQL = sSQL & ", [Product].[CompletionQuSetID] "
            sSQL = sSQL & ", [Product].[DespatchQuSetID] "
            sSQL = sSQL & ", [Product].[BatchStartQuSetID] "
            sSQL = sSQL & ", [Product].[BatchFinishQuSetID] "
            sSQL = sSQL & ", [Product].[BatchIntervalQuSetID] "
            sSQL = sSQL & ", [Product].[ShiftStartQuSetID] "
            sSQL = sSQL & ", [Product].[ShiftFinishQuSetID] "
            sSQL = sSQL & ", [Product].[BatchIssueQuSetID] "
            sSQL = sSQL & ", [Product].[NoMixedPackages] "
            sSQL = sSQL & ", [Product].[QATestInterval] "
            sSQL = sSQL & ", [Product].[PurchaserID] "
            sSQL = sSQL & ", [Product].[CostMethodID] "
            sSQL = sSQL & ", [Product].[PackagePrefixID] "
            sSQL = sSQL & ", [Product].[ServingSize] "
            sSQL = sSQL & ", [Product].[PosRelDateFormatID] "
            sSQL = sSQL & ", [Product].[IsPrototypeFlag] "
            sSQL = sSQL & ", [Product].[PurchasingOfficerID] "
            sSQL = sSQL & ", [Product].[PurchasingMethodID] "
            sSQL = sSQL & ", [Product].[ReplenishMethodID] "
            sSQL = sSQL & ", [Product].[SundryItem] "
            sSQL = sSQL & ", [Product].[CreatedByID] "
            sSQL = sSQL & ", [Product].[UpdatedByID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "SalesNotes", "Product", "Product_ML", "SalesNotes")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "SalesDescription", "Product", "Product_ML", "SalesDescription")
            sSQL = sSQL & ", [Product].[FileMakerExternalID] "
            sSQL = sSQL & ", [Product].[ProductLineID] "
            sSQL = sSQL & ", [Product].[ProductSeriesID] "
            sSQL = sSQL & ", [Product].[InwardScanTypeID] "
            sSQL = sSQL & ", [Product].[OutwardScanTypeID] "
            sSQL = sSQL & ", [Product].[StocktakeScanTypeID] "
            sSQL = sSQL & ", [Product].[MovementScanTypeID] "
            sSQL = sSQL & ", [Product].[FreeStorageDays] "
            sSQL = sSQL & ", [Product].[SerialBatchLength] "
            sSQL = sSQL & ", [Product].[StorageProdGroupID] "
            sSQL = sSQL & ", [Product].[DefaultSalesOrderTypeID] "
            sSQL = sSQL & ", [Product].[ProductSalesGroupID] "
            sSQL = sSQL & ", [Product].[ProductFinanceGroupID] "
            sSQL = sSQL & ", [Product].[PriorityReleaseFlag] "
            sSQL = sSQL & ", [Product].[IsKitProduct] "
            sSQL = sSQL & ", [Product].[IsKitAssembledPrePick] "
            sSQL = sSQL & ", [Product].[KitDescription] "
            sSQL = sSQL & ", [Product].[WEBBodyText] "
            sSQL = sSQL & ", [Product].[CycleCountCategoryID] "
            sSQL = sSQL & ", [Product].[AcceptableCountVariance] "
            sSQL = sSQL & ", [Product].[WMSProductID] "
            sSQL = sSQL & ", [Product].[ProductColourObjectID] "
            sSQL = sSQL & ", [Product].[ProductColourObjectID2] "
            sSQL = sSQL & ", [Product].[ProductColourObjectID3] "
            sSQL = sSQL & ", [Product].[ProductMaterialID] "
            sSQL = sSQL & ", [Product].[ProductColourID] "
            sSQL = sSQL & ", [Product].[MFGProgrammingCode] "
            sSQL = sSQL & ", [Product].[ProductStatsGroupID] "
            sSQL = sSQL & ", [Product].[IsAccessoryKit] "
            sSQL = sSQL & ", [Product].[ProductSizeID] "
            sSQL = sSQL & ", [Product].[ProductStyleID] "
            sSQL = sSQL & ", [Product].[DepartmentID] "
            sSQL = sSQL & ", [Product].[useMFGProductGrainOrientation] "
            sSQL = sSQL & ", [Product].[WeightTowball] "
            sSQL = sSQL & ", [Product].[WeightTare] "
            sSQL = sSQL & ", [Product].[WeightLoading] "
            sSQL = sSQL & ", [Product].[IncludeSlipSheet] "
            If bGetImage Then
                sSQL = sSQL & ", [Product].[ProductImage] "
            End If
            sSQL = sSQL & " FROM [Product] "
            ' A LEFT JOIN keeps products that have no Product_ML row at all.
            sSQL = sSQL & " LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID]"

            ' For SQL Server the language test sits in the ON clause, so products with no row in
            ' the current language still appear. Other databases get it as a WHERE on the joined
            ' row, which keeps products with no ML row or with one in the current language.
            If dbConnection.GetDatabaseType = "SQL Server" Then
                sSQL = sSQL & " AND [Product_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            Else
                sSQL = sSQL & " WHERE [Product_ML].[ID] IS NULL OR [Product_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            End If

            ' Closing the derived table under the alias [Product] lets sCondition use column names
            ' without caring whether they came from Product or Product_ML.
            sSQL = sSQL & ") AS [Product] "
            ' sCondition is appended verbatim, so an empty string returns every product.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Totals the warehouse quantities of one product across all its WMS_ProdWH rows and returns a
    ''' one-row dataset. AvailQty is stock on hand less sales and manufacturing commitments: 100 on
    ''' hand, 30 committed and 20 committed to manufacturing give 50.
    ''' </summary>
    Public Shared Function GetSummarisedDetails(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As System.Data.DataSet
        Dim dtsData As System.Data.DataSet = Nothing
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT "
            sSQL = sSQL & "  SUM(SOHQty) AS SOHQty"
            sSQL = sSQL & ", SUM(CommittedQty) AS CommittedQty "
            sSQL = sSQL & ", SUM(OnOrderQty) AS OnOrderQty "
            sSQL = sSQL & ", SUM(InTransitQty) AS InTransitQty "
            sSQL = sSQL & ", SUM(MFGOnOrderQty) AS InProductionQty "
            sSQL = sSQL & ", SUM(MFGCommittedQty) AS ProdCommittedQty "
            ' Computed from the sums in the same row, so it is NULL whenever any of the three sums
            ' is NULL, until the fix-up below replaces it.
            sSQL = sSQL & ", SUM(SOHQty) - SUM(CommittedQty) - SUM(MFGCommittedQty) AS AvailQty "
            sSQL = sSQL & ", SUM(WIPQty) AS WIPQty "
            sSQL = sSQL & ", SUM(FcstCommittedQty) AS FcstCommittedQty "
            sSQL = sSQL & ", SUM(FcstOnOrderQty) AS FcstOnOrderQty "
            sSQL = sSQL & ", SUM(FcstMfgOnOrderQty) AS FcstMfgOnOrderQty "
            sSQL = sSQL & ", SUM(FcstMfgCommittedQty) AS FcstMfgCommittedQty "
            sSQL = sSQL & " FROM WMS_ProdWH "
            sSQL = sSQL & " WHERE ProductID = " & lProductID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' An aggregate without GROUP BY still returns one row when no warehouse rows
                ' exist, with every SUM NULL. Those NULLs are turned into 0 so callers can read
                ' numbers. On error, the dataset is returned as the connector gave it.
                Case DBConnector.TrueFalseErrorType.False
                    Dim iCount As Integer
                    For iCount = 0 To dtsData.Tables(0).Columns.Count - 1
                        If IsDBNull(dtsData.Tables(0).Rows(0)(iCount)) Then
                            dtsData.Tables(0).Rows(0)(iCount) = 0
                        End If
                    Next
                Case DBConnector.TrueFalseErrorType.True
                    'Nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsData

    End Function

    ''' <summary>
    ''' Returns 0 for product ID 0, for a missing product and on error. The sales unit and
    ''' traceability lookups below follow the same pattern.
    ''' </summary>
    Public Shared Function GetProductSOH_UOMID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim sSQL As String = ""
        Dim lUOM_ID As Long

        Try
            ' ID 0 returns 0 without querying.
            If lProductID = 0 Then
                Return 0
            End If
            sSQL = "SELECT SOH_UOMID FROM Product WHERE ID = " & lProductID
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    lUOM_ID = dtsData.Tables(0).Rows(0)("SOH_UOMID")
                Case DBConnector.TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lUOM_ID
    End Function

    Public Shared Function GetProductSales_UOMID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim sSQL As String = ""
        Dim lUOM_ID As Long

        Try
            If lProductID = 0 Then
                Return 0
            End If
            sSQL = "SELECT Sales_UOMID FROM Product WHERE ID = " & lProductID
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    lUOM_ID = dtsData.Tables(0).Rows(0)("Sales_UOMID")
                Case DBConnector.TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lUOM_ID
    End Function

    Public Shared Function GetProductTraceability(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim sSQL As String = ""
        Dim lTraceability As Long = 0

        Try
            If lProductID = 0 Then
                Return 0
            End If
            sSQL = "SELECT TraceabilityID FROM Product WHERE ID = " & lProductID
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    lTraceability = dtsData.Tables(0).Rows(0)("TraceabilityID")
                Case DBConnector.TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lTraceability
    End Function

    ''' <summary>
    ''' Unlike the lookups above, there is no early return here, so ID 0 is queried like any other
    ''' ID. A missing row or an error returns 0.
    ''' </summary>
    Public Shared Function GetProductGroupID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim sSQL As String = ""
        Dim lUOM_ID As Long

        Try
            sSQL = "SELECT ProductGroupID FROM Product WHERE Product.ID = " & lProductID
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    lUOM_ID = dtsData.Tables(0).Rows(0)("ProductGroupID")
                Case DBConnector.TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lUOM_ID
    End Function

    ''' <summary>
    ''' Reads only the image column. A missing product, a NULL image or an error all return Nothing.
    ''' </summary>
    Public Shared Function GetProductImage(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As System.Drawing.Image
        Dim imgReturn As System.Drawing.Image = Nothing
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim drData As DataRow

            sSQL = "SELECT ProductImage FROM Product WHERE ID = " & lProductID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    drData = dtsData.Tables(0).Rows(0)
                    If Not (IsDBNull(drData("ProductImage"))) Then
                        imgReturn = clsImages.BytesToImage(CType(drData("ProductImage"), Byte()), typConnection)
                    Else
                        imgReturn = Nothing
                    End If

                Case DBConnector.TrueFalseErrorType.True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return imgReturn

    End Function

#End Region

#Region "GetDetails"
    ''' <summary>
    ''' iGetDetails lookup that resolves a product by ID, code or long description and fills the
    ''' ByRef outputs. Returns True only for exactly one match. An ID search reads the product with
    ''' no other filters. Code and description searches are limited to active products, the
    ''' instance's customer, group, kit and prototype settings, and the caller's principal and type
    ''' filters.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, _
                    ByRef sCode As String, _
                    ByRef sDescription As String, _
                    ByVal sSearch1 As String, _
                    ByVal sSearch2 As String, _
                    ByVal eSearch As eSearchField, _
                    ByVal chlHandler As CentralHandlerLibrary.Handler) _
                    As Boolean Implements iGetDetails.GetDetails

        Dim sSQL As String = ""
        Try
            sSQL = ""
            ' For code and description searches, the query becomes a derived table under TOP 2,
            ' which is enough to tell one match from several without reading them all.
            If eSearch <> eSearchField.ID Then
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [Product].[ID] "
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "Product", "Product_ML", "Code")
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "LongDescription", "Product", "Product_ML", "LongDescription")
            sSQL = sSQL & ", [Product].[PrincipalID] " & vbNewLine
            sSQL = sSQL & ", [Product].[NonInventoryItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[MakeItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[BuyItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[NonSaleableItem] " & vbNewLine
            sSQL = sSQL & ", [Product].[Active] "
            sSQL = sSQL & ", [Product].[CustomerID] "
            sSQL = sSQL & ", [Product].[IsKitProduct] "
            sSQL = sSQL & ", [Product].[ProductGroupID] "
            sSQL = sSQL & " FROM [Product] "
            sSQL = sSQL & " LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID]"
            sSQL = sSQL & " AND [Product_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine

            ' An ID search compares the numeric ID only. The Active, principal, customer, group,
            ' prototype and kit filters are not applied.
            If (eSearch = eSearchField.ID) Then
                sSQL = sSQL & " WHERE [Product].[ID] = " & lID

            Else
                ' Prototype products are hidden when the user has a security object that lacks the
                ' mnuProduct_EditPrototype permission, or when the instance suppresses them. With
                ' no security object at all, they are shown unless suppressed. This filter sits
                ' inside the derived table, before the outer WHERE.
                If (Not IsNothing(chlHandler.SecurityObject) AndAlso
                        Not chlHandler.SecurityObject.Permission("mnuProduct_EditPrototype")) OrElse
                                                                    _bSuppressPrototypes Then
                    sSQL = sSQL & " WHERE      [Product].[IsPrototypeFlag] = " & DBConnector.YesNoType.No
                End If

                sSQL = sSQL & " ) As [Product] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' Code and description are matched exactly, not as patterns, against the
                        ' resolved columns of the derived table.
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL = sSQL & " LongDescription = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' Only active products are returned to code and description searches.
                sSQL = sSQL & " AND Active = 1 "
                ' sSearch1 carries a principal ID as text. Val turns '12' into 12 and non-numeric
                ' text into 0.
                If sSearch1 <> "" Then
                    sSQL = sSQL & " AND [PrincipalID] = " & CLng(Val(sSearch1))
                End If
                ' Allows products shared by all customers (CustomerID 0), as well as the
                ' customer's and the parent's own products.
                If _lCustomerID <> 0 Then
                    sSQL = sSQL & " AND (CustomerID = 0 OR CustomerID = " & _lCustomerID & " OR CustomerID = " & _lParentID & ") "
                End If

                If _lProductGroupID <> 0 Then
                    sSQL = sSQL & " AND [ProductGroupID] = " & _lProductGroupID
                End If

                If sSearch2 <> "" Then
                    ' We want to limit the Products to show to only "Buy Items"
                    Dim sCriteria As String = ""
                    ' sSearch2 carries an eProdSearchType value as text. Unknown values add no
                    ' filter.
                    Select Case Val(sSearch2)

                        Case CInt(eProdSearchType.AllStockGroupNonSerial)
                            sCriteria = " NonInventoryItem = " & DBConnector.YesNoType.No

                        Case CInt(eProdSearchType.MakeOnly)
                            sCriteria = " MakeItem = " & DBConnector.YesNoType.Yes

                        Case CInt(eProdSearchType.PurchaseOnly)
                            sCriteria = " BuyItem = " & DBConnector.YesNoType.Yes

                        Case CInt(eProdSearchType.NonSaleableOnly)
                            sCriteria = " NonSaleableItem = " & DBConnector.YesNoType.No

                        Case Else
                            sCriteria = ""

                    End Select
                    If sCriteria <> "" Then
                        If sSQL <> "" Then
                            sSQL = sSQL & " AND "
                        End If
                        sSQL = sSQL & sCriteria
                    End If

                End If

                If KitProductsOnly Then
                    sSQL = sSQL & " AND IsKitProduct = " & DBConnector.YesNoType.Yes
                End If

            End If

            ' The query runs through the handler's database object, because the interface method
            ' receives only the handler and no clsConnectionVars.
            Dim dtsData As System.Data.DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows mean the search is ambiguous, so False is returned and the ByRef
                    ' outputs are left untouched.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        ' To many records - get all
                        Return False

                    Else
                        ' Exactly one match: all three outputs are overwritten from the row, so a
                        ' description search also returns the code and vice versa.
                        sCode = dtsData.Tables(0).Rows(0)("Code")
                        sDescription = dtsData.Tables(0).Rows(0)("LongDescription")
                        lID = dtsData.Tables(0).Rows(0)("ID")
                        Return True

                    End If

                Case DBConnector.TrueFalseErrorType.True
                    ' No Data
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region " Shared Functions "

    ''' <summary>
    ''' Sets the checkbox caption to the customer or own-stock wording. The translated texts are
    ''' loaded once per language, with English literals as the fallback when a translation comes
    ''' back empty. lCustomerID above 0 selects the customer wording.
    ''' </summary>
    Public Shared Sub SetOwnStockOnlyText(lCustomerID As Long, chkOwnStockOnly As CheckBox, typConnection As clsConnectionVars)
        Try
            ' Reloads when the customer caption is still empty or the language has changed since
            ' the last load. The own-stock caption is not checked separately.
            If _sCustomerStockOnly = "" Or Not _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                LoadCheckboxTranslations(typConnection)
            End If

            If lCustomerID > 0 Then
                If _sCustomerStockOnly = "" Then _sCustomerStockOnly = "Customer's stock only"
                ' An empty translation falls back to the English caption, which is kept in the
                ' shared field, so the fallback is cached too.
                chkOwnStockOnly.Text = _sCustomerStockOnly
            Else
                If _sOwnStockOnly = "" Then _sOwnStockOnly = "Own stock only"
                chkOwnStockOnly.Text = _sOwnStockOnly
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Fetches both captions from the TRANSLATIONS parameters by their English descriptions and
    ''' records the language, so SetOwnStockOnlyText can tell when the cache is stale.
    ''' </summary>
    Private Shared Sub LoadCheckboxTranslations(typConnection As clsConnectionVars)
        Try
            _sCustomerStockOnly = typConnection.prmParameters.GetParamID("TRANSLATIONS",
                                                          SearchParam_Types.Description,
                                                          "Customer's Stock Only",
                                                          SearchParam_SortByTypes.Code)

            _sOwnStockOnly = typConnection.prmParameters.GetParamID("TRANSLATIONS",
                                                  SearchParam_Types.Description,
                                                  "Own stock only",
                                                  SearchParam_SortByTypes.Code)

            ' Recorded even when the texts come back empty. An empty customer caption then
            ' triggers a reload on the next call.
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' True when the product needs no receipt test now: product ID 0, a non-positive interval, or a
    ''' next test date still in the future. The next date is the last test date moved on by the
    ''' interval in the unit named by the INTERVAL parameter. A last test on 1 March with 2 MONTH
    ''' gives 1 May, so the result is True until then.
    ''' </summary>
    Public Shared Function CheckReceiptTestDate(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            If lProductID = 0 Then Return True

            Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, False)
            ' The INTERVAL parameter's code names the unit of RcptTestInterval: DAY, WEEK, MONTH
            ' or YEAR. Any other code leaves the last test date as the next one.
            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("INTERVAL", typProduct.RcptTestIntervalID)
            If typProduct.RcptTestInterval <= 0 Then Return True

            Dim dteNextRcptTestDate As Date
            With typProduct
                Select Case typParam.Code
                    Case "DAY"
                        dteNextRcptTestDate = .LastRcptTestDate.AddDays(.RcptTestInterval)
                    Case "WEEK"
                        ' WEEK is handled as seven days per interval: 3 weeks from 1 March gives
                        ' 22 March.
                        dteNextRcptTestDate = .LastRcptTestDate.AddDays(.RcptTestInterval * 7)
                    Case "MONTH"
                        dteNextRcptTestDate = .LastRcptTestDate.AddMonths(.RcptTestInterval)
                    Case "YEAR"
                        dteNextRcptTestDate = .LastRcptTestDate.AddYears(.RcptTestInterval)
                    Case Else
                        dteNextRcptTestDate = typProduct.LastRcptTestDate
                End Select
            End With

            ' A due date at or before now leaves False, meaning a test is due. Exceptions also
            ' return False.
            If dteNextRcptTestDate > Now() Then bReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Formats the default target weight with the Round_3 number format, followed by that unit's
    ''' code, for use in a column header. Returns an empty string when no target applies and Nothing
    ''' on an exception.
    ''' </summary>
    Public Shared Function GetTargetWeightUOMHeader(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim typTargetUOM As New cls_ProdAltUOM
            Dim sReturn As String = ""

            If (GetDefaultProductTargetAmount(lPrincipalID, lProductID, typTargetUOM, typConnection)) Then
                sReturn = typConnection.mlpProcessor.FormatNumber(typTargetUOM.TargetWeight, "Round_3") & " " & typTargetUOM._UOM_Code
            Else
                sReturn = ""
            End If

            Return sReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the unit conversion that defines the product's target weight and returns it through
    ''' typTargetUOM. Returns False for product ID 0, when no conversion list is found, and when no
    ''' row qualifies.
    ''' </summary>
    Public Shared Function GetDefaultProductTargetAmount(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByRef typTargetUOM As cls_ProdAltUOM, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            If lProductID = 0 Then Return False
            ' Populate_ProdAltUOM_Cached supplies the product's unit conversions for the
            ' principal. Nothing ends the search.
            Dim typarUOMConversions() As cls_ProdAltUOM = clsProdAltUOM.Populate_ProdAltUOM_Cached(lPrincipalID, lProductID, typConnection)
            If typarUOMConversions Is Nothing Then Return False

            Dim dConversionSmallest_Cases As Decimal

            Dim iCount As Integer
            Dim iDefault As Integer
            Dim bTargetWeightFound As Boolean
            For iCount = 0 To typarUOMConversions.Count - 1
                ' AndAlso binds tighter than Or in VB, so this reads as ConversionQty <> 0 Or
                ' (first row AndAlso ...) Or first row. A row is therefore examined when its
                ' conversion is non-zero or it is the first row.
                If typarUOMConversions(iCount).ConversionQty <> 0 Or iCount = 0 AndAlso
                        typarUOMConversions(iCount).ConversionQty < dConversionSmallest_Cases Or
                        iCount = 0 Then
                    dConversionSmallest_Cases = typarUOMConversions(iCount).ConversionQty
                    ' A row qualifies when both weights are positive and the target is at least
                    ' the declared weight. Later qualifying rows replace earlier ones, so the last
                    ' one wins: with rows (declared 5, target 5.2) and (declared 10, target 10.4),
                    ' the second is returned.
                    If typarUOMConversions(iCount).DeclaredWeight > 0 And typarUOMConversions(iCount).TargetWeight > 0 Then
                        If typarUOMConversions(iCount).TargetWeight >= typarUOMConversions(iCount).DeclaredWeight Then
                            bTargetWeightFound = True
                            iDefault = iCount
                        End If
                    End If
                End If
            Next


            ' Having found a row means the array is non-empty, so the function returns True with
            ' typTargetUOM set to the chosen row.
            If bTargetWeightFound Then
                If typarUOMConversions.Length > 0 Then
                    typTargetUOM = typarUOMConversions(iDefault)
                End If
                Return (typarUOMConversions.Count > 0)
            Else
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Retitles the TargetAmount grid column with the product's default target and unit. It hides
    ''' the column when that is requested and no target exists; otherwise it sets the column
    ''' right-aligned at width 100 or 80 and resizes the ProductDesc column. Returns whether a
    ''' target was found.
    ''' </summary>
    Public Shared Function SetTargetAmountColumn(ByVal lProductID As Long, ByVal grdGrid As ICSGrid.StdGrid, ByVal bHideColumnIfNoTarget As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bTargetsDefined As Boolean = False
        Try
            Dim sTargetUOMString As String = ""

            ' Principal -1 is passed to the target lookup along with the product ID.
            sTargetUOMString = clsProduct.GetTargetWeightUOMHeader(-1, lProductID, typConnection)
            If sTargetUOMString <> "" Then
                ' Wraps the target text in parentheses after 'Target'. With no target, the header
                ' is just 'Target'.
                sTargetUOMString = " (" & sTargetUOMString & ")"
                bTargetsDefined = True
            Else
                bTargetsDefined = False
            End If

            Dim iCol As Integer = grdGrid.ColIndex("TargetAmount")
            ' ColIndex gives -1 when the grid has no TargetAmount column. Header and width changes
            ' are then skipped, though hiding is still requested when it applies.
            If iCol > -1 Then
                grdGrid.TableStyles(0).GridColumnStyles(iCol).HeaderText = "Target" & sTargetUOMString
            End If

            ' When hiding is not requested and no target exists, the column stays visible at width
            ' 80.
            If bHideColumnIfNoTarget And Not bTargetsDefined Then
                clsCommonFunctions.HideColumn(grdGrid, "TargetAmount", typConnection, "ProductDesc")

            ElseIf bTargetsDefined And iCol > -1 Then
                grdGrid.TableStyles(0).GridColumnStyles(iCol).Width = 100
                grdGrid.TableStyles(0).GridColumnStyles(iCol).Alignment = HorizontalAlignment.Right
                gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex("ProductDesc"), 100)

            ElseIf bTargetsDefined = False And iCol > -1 Then
                grdGrid.TableStyles(0).GridColumnStyles(iCol).Width = 80
                grdGrid.TableStyles(0).GridColumnStyles(iCol).Alignment = HorizontalAlignment.Right
                gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex("ProductDesc"), 100)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bTargetsDefined
    End Function

    ''' <summary>
    ''' Formats an amount with the Round_3 format and appends the fixed text ' Kg'.
    ''' </summary>
    Public Shared Function CreateTargetAmountDisplayValue(ByVal decTargetAmount As Decimal, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sReturn As String = typConnection.mlpProcessor.FormatNumber(decTargetAmount, "Round_3") & " Kg"
            Return sReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts active formulas affected by a change to this product: formulas that make it and
    ''' formula lines that use it as an ingredient. dicFormulaCodes collects formula code to formula
    ''' ID, keeping the first ID seen for each code. The result is the sum, so two formulas making
    ''' the product and three lines using it return 5. Returns 0 for a non-positive product ID or on
    ''' an exception.
    ''' </summary>
    Public Shared Function AssessFormulasForProduct(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars,
                                           Optional ByVal alTopLevelAffectedIDs() As Long = Nothing,
                                           Optional ByVal alIncludedAffectedIDs() As Long = Nothing,
                                           Optional ByRef dicFormulaCodes As Dictionary(Of String, Long) = Nothing) As Long
        Try
            Dim sSQL As String = ""
            Dim lFormulaCount As Long
            Dim lIncludedCount As Long

            ' Non-positive IDs return 0 before the dictionary is touched.
            If lProductID <= 0 Then Return 0

            ' The dictionary is cleared first, so the caller must pass one. Afterwards it holds
            ' only this product's formulas.
            dicFormulaCodes.Clear()
            ReDim alIncludedAffectedIDs(0)
            ReDim alTopLevelAffectedIDs(0)

            ' Top level: active formulas whose output is this product.
            sSQL = "SELECT ID, [Code] FROM [FML_Formula] WHERE [Active] = 1 AND ProductID = " & lProductID.ToString
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    lFormulaCount = 0
                    For iCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        lFormulaCount = lFormulaCount + 1
                        ReDim Preserve alTopLevelAffectedIDs(lFormulaCount)
                        alTopLevelAffectedIDs(lFormulaCount) = dtsData.Tables(0).Rows(iCount)("ID")
                        ' A duplicate code keeps the ID added first. A code seen here is not
                        ' replaced by the ingredient query below.
                        If Not dicFormulaCodes.Keys.Contains(dtsData.Tables(0).Rows(iCount)("Code").ToString()) Then
                            dicFormulaCodes.Add(dtsData.Tables(0).Rows(iCount)("Code"), dtsData.Tables(0).Rows(iCount)("ID"))
                        End If
                    Next

                Case DBConnector.TrueFalseErrorType.True
                    'Nothing for now
            End Select

            ' Included: active formulas with a line that uses this product. The GROUP BY over
            ' code, formula ID and line ID returns each line once, even if the join repeats it.
            sSQL = "SELECT FH.Code, FH.ID as FormulaID, FL.ID as FormulaLineID "
            sSQL = sSQL & " FROM [FML_Formula] FH "
            sSQL = sSQL & " LEFT JOIN [FML_FormulaLine] FL "
            sSQL = sSQL & " ON FH.ID = FL.FormulaID "
            sSQL = sSQL & " WHERE [Active] = 1 AND FL.ProductID = " & lProductID.ToString
            sSQL = sSQL & " GROUP BY FH.Code,FH.ID, FL.ID ORDER BY FH.Code,FH.ID, FL.ID "
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The connector's error is cleared after reporting, so it does not surface
                    ' again in a later check.
                    typConnection.dbcConnector.ClearErrorException()

                Case DBConnector.TrueFalseErrorType.False
                    lIncludedCount = 0
                    For iCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        lIncludedCount = lIncludedCount + 1
                        ReDim Preserve alIncludedAffectedIDs(lIncludedCount)
                        alIncludedAffectedIDs(lIncludedCount - 1) = dtsData.Tables(0).Rows(iCount)("FormulaLineID")
                        If Not dicFormulaCodes.Keys.Contains(dtsData.Tables(0).Rows(iCount)("Code").ToString()) Then
                            dicFormulaCodes.Add(dtsData.Tables(0).Rows(iCount)("Code"), dtsData.Tables(0).Rows(iCount)("FormulaID"))
                        End If
                    Next

                Case DBConnector.TrueFalseErrorType.True
                    'Nothing for now
            End Select

            Return lFormulaCount + lIncludedCount

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Counts open batch cards for the product plus their lines, where open means any status other
    ''' than locked, closed or cancelled. dicBatchNumbers maps batch number to batch card ID,
    ''' keeping the first ID. Returns the card count plus the joined row count; a non-positive ID or
    ''' an exception returns 0.
    ''' </summary>
    Public Shared Function AssesBatchCardsForProduct(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal alTopLevelAffectedIDs() As Long = Nothing,
                                                  Optional ByVal alIncludedAffectedIDs() As Long = Nothing,
                                                  Optional ByRef dicBatchNumbers As Dictionary(Of String, Long) = Nothing) As Long
        Try
            Dim sSQL As String = ""
            Dim sClosed_Status As String = ""
            Dim lBatchCardCount As Long
            Dim lIncludedCount As Long

            If lProductID <= 0 Then Return 0

            dicBatchNumbers.Clear()
            ReDim alIncludedAffectedIDs(0)
            ReDim alTopLevelAffectedIDs(0)

            ' The three excluded status values are read from BATCH_CARD_STATUS and joined into a
            ' comma list for NOT IN. Values 4, 5 and 6 would give '4,5, 6'.
            sClosed_Status = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", clsStandardVar.STATUS_LOCKED, ManageParameters.ReturnTypes.NumField1, False)
            sClosed_Status = sClosed_Status & ","
            sClosed_Status = sClosed_Status & clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", clsStandardVar.STATUS_CLOSED, ManageParameters.ReturnTypes.NumField1, False)
            sClosed_Status = sClosed_Status & ", " & clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", clsStandardVar.STATUS_CANCELLED, ManageParameters.ReturnTypes.NumField1, False)


            ' Top level: batch cards producing this product that are still open.
            sSQL = "SELECT ID, BatchNumber FROM [FML_BatchCard] WHERE [StatusID] NOT IN (" & sClosed_Status & ")"
            sSQL = sSQL & "  AND ProductID = " & lProductID.ToString
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    ' The number of open cards, taken from the row count. The loop keeps the first
                    ' card ID per batch number.
                    lBatchCardCount = dtsData.Tables(0).Rows.Count
                    For iCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        ReDim Preserve alTopLevelAffectedIDs(UBound(alTopLevelAffectedIDs) + 1)
                        alTopLevelAffectedIDs(UBound(alTopLevelAffectedIDs) - 1) = dtsData.Tables(0).Rows(iCount)("ID")
                        If Not dicBatchNumbers.Keys.Contains(dtsData.Tables(0).Rows(iCount)("BatchNumber").ToString()) Then
                            dicBatchNumbers.Add(dtsData.Tables(0).Rows(iCount)("BatchNumber"), dtsData.Tables(0).Rows(iCount)("ID"))
                        End If
                    Next

                Case DBConnector.TrueFalseErrorType.True
                    ' Nothing for now
            End Select

            ' The LEFT JOIN returns one row per line, or a single row with a NULL line ID for a
            ' card with no lines, so such a card still adds 1 to the included count. Val turns the
            ' NULL's empty text into 0.
            sSQL = "SELECT BH.ID AS [BatchCardID], BH.BatchNumber, BL.ID AS [BatchCardLineID] FROM [FML_BatchCard] BH "
            sSQL = sSQL & "LEFT JOIN [FML_BatchCardLine] BL "
            sSQL = sSQL & "ON BH.ID = BL.BatchCardID "
            sSQL = sSQL & ""
            sSQL = sSQL & "WHERE [StatusID] NOT IN (" & sClosed_Status & ")"
            sSQL = sSQL & "  AND BH.ProductID = " & lProductID.ToString
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()

                Case DBConnector.TrueFalseErrorType.False
                    lIncludedCount = dtsData.Tables(0).Rows.Count
                    For iCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        ReDim Preserve alIncludedAffectedIDs(UBound(alIncludedAffectedIDs) + 1)
                        alIncludedAffectedIDs(UBound(alIncludedAffectedIDs) - 1) = Val(dtsData.Tables(0).Rows(iCount)("BatchCardLineID").ToString)
                        If Not dicBatchNumbers.Keys.Contains(dtsData.Tables(0).Rows(iCount)("BatchNumber").ToString()) Then
                            dicBatchNumbers.Add(dtsData.Tables(0).Rows(iCount)("BatchNumber"), dtsData.Tables(0).Rows(iCount)("BatchCardID"))
                        End If
                    Next

                Case DBConnector.TrueFalseErrorType.True
                    'Nothing for now
            End Select

            Return lIncludedCount + lBatchCardCount

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    Public Shared Function CorrectTargetWeightsInBatchCards(lProductID As Long, decNewTarget As Decimal, decNewDeclared As Decimal, typConnection As clsConnectionVars) As Object
        Try
            Dim sInClause As String = ""
            Dim sSQL As String

            sSQL = "UPDATE [FML_BatchCard] SET [TargetAmount] = " & decNewTarget & " WHERE [ID] IN (" & sInClause & ")"


        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the product's shelf life to the manufacture date. The interval count and unit ID come
    ''' from typProduct when it is given; otherwise they are read from the Product row. Manufacture
    ''' on 10 January with 2 WEEK gives 24 January. An unknown unit, a missing product or an error
    ''' returns the manufacture date itself.
    ''' </summary>
    Public Shared Function GetUseByDate(ByVal lProductID As Long, ByVal dteMfgDate As Date, ByVal typConnection As clsConnectionVars, Optional typProduct As cls_Product = Nothing) As Date
        Dim lNoOfIntervals As Integer
        Dim dteUseByDate As Date = dteMfgDate
        Try

            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim drData As DataRow
            Dim lIntervalUOM As Long

            ' A passed product avoids the query. Its ShelfLifeInterval and ShelfLifeIntervalID are
            ' used as they stand, whether or not they have been saved.
            If Not typProduct Is Nothing Then
                lNoOfIntervals = typProduct.ShelfLifeInterval
                lIntervalUOM = typProduct.ShelfLifeIntervalID
            Else

                sSQL = "SELECT ShelfLifeInterval, ShelfLifeIntervalID FROM Product WHERE ID = " & lProductID
                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.False
                        drData = dtsData.Tables(0).Rows(0)
                        lNoOfIntervals = CInt(drData("ShelfLifeInterval"))
                        lIntervalUOM = CLng(drData("ShelfLifeIntervalID"))

                    Case DBConnector.TrueFalseErrorType.True

                End Select
            End If

            ' The unit ID is mapped to EnumIntervalType through the INTERVAL parameter's
            ' NumField1.
            Select Case clsParamVar.GetEnum(typConnection, "INTERVAL", lIntervalUOM, ManageParameters.ReturnTypes.NumField1, False)
                Case EnumIntervalType.DAY
                    dteUseByDate = dteMfgDate.AddDays(lNoOfIntervals)
                Case EnumIntervalType.MONTH
                    ' AddMonths keeps the day where it can and clamps to the month's end: 31
                    ' January plus one month gives the last day of February.
                    dteUseByDate = dteMfgDate.AddMonths(lNoOfIntervals)
                Case EnumIntervalType.WEEK
                    dteUseByDate = dteMfgDate.AddDays(lNoOfIntervals * 7)
                Case EnumIntervalType.YEAR
                    dteUseByDate = dteMfgDate.AddYears(lNoOfIntervals)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dteUseByDate

    End Function

    ''' <summary>
    ''' Returns the toll break-up rows from the database function dbo.GetTollBreakup for the
    ''' finished product, formula, date and quantity, passing the product's customer. A query error
    ''' returns an empty view. An empty result returns a view over the empty table.
    ''' </summary>
    Public Shared Function GetProductTollBreakUp(ByVal lFinishedProductID As Long, ByVal lFinishedFormulaID As Long, ByVal dteEffectiveDate As Date, ByVal decProductQty As Decimal, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtlBreakUp As DataView = New DataView
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lFinishedProductID, False, True)
            'we only sending 1 as we are passing product qty
            Dim iNoOfRuns As Integer = 1

            ' Arguments go in this order: finished product, effective date, formula, quantity,
            ' customer, quantity again, then the run count fixed at 1.
            sSQL = "SELECT * FROM dbo.GetTollBreakup(" & lFinishedProductID & ", " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate)
            sSQL = sSQL & ", " & lFinishedFormulaID & ", " & decProductQty & "," & typProduct.CustomerID & ", " & decProductQty & "," & iNoOfRuns & ") "
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Else
                    dtlBreakUp = New DataView(dtsData.Tables(0))

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtlBreakUp
    End Function

    ''' <summary>
    ''' Recalculates hours on the product's procedure finished-product rows for its formula. Qty is
    ''' the formula base quantity times the conversion for the formula's unit. Overhead hours are
    ''' Qty divided by units per hour, and labour hours are that times the number of persons, both
    ''' rounded to 6 places. Base 200, conversion 1, 50 units per hour and 3 persons give 4 overhead
    ''' and 12 labour hours.
    ''' </summary>
    Public Shared Function UpdateProcedureLabourRates(ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean
        Dim sSQL As String
        Try
            ' A product without a formula has no procedure rows to recalculate, so it returns
            ' True.
            If typProduct.FormulaID = 0 Then Return True

            sSQL = ""
            sSQL = "UPDATE FML_ProcedureFinProduct SET OverheadHours  = ROUND(ProcedureLines.Qty / ProcedureLines.UnitsPerHour,6) " & vbCrLf
            sSQL = sSQL & ", LabourHours= ROUND((ProcedureLines.Qty / ProcedureLines.UnitsPerHour) * ProcedureLines.NumberOfPersons,6) " & vbCrLf

            sSQL = sSQL & " FROM FML_ProcedureFinProduct " & vbCrLf
            sSQL = sSQL & " INNER JOIN ( " & vbCrLf
            sSQL = sSQL & " SELECT FML_ProcedureFinProduct.ID, FML_ProcedureFinProduct.UnitsPerHour " & vbCrLf
            sSQL = sSQL & ", FML_ProcedureFinProduct.NumberOfPersons " & vbCrLf
            sSQL = sSQL & ", FML_Formula.BaseQty * ISNULL(ProdAltUOM.ConversionQty,0) AS Qty " & vbCrLf
            sSQL = sSQL & " FROM FML_ProcedureFinProduct " & vbCrLf
            sSQL = sSQL & " INNER JOIN FML_Procedure ON FML_Procedure.ID = FML_ProcedureFinProduct.ProcedureID " & vbCrLf
            sSQL = sSQL & " INNER JOIN FML_Formula ON FML_Formula.ID = FML_Procedure.FormulaID " & vbCrLf
            ' The inner join limits the update to rows whose product has a conversion for the
            ' formula's unit; other rows keep their hours.
            sSQL = sSQL & " INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = FML_ProcedureFinProduct.ProductID AND ProdAltUOM.UOMID = FML_Formula.UOMID " & vbCrLf
            sSQL = sSQL & " WHERE FML_ProcedureFinProduct.ProductID = " & typProduct.ID & vbCrLf
            sSQL = sSQL & " AND FML_Procedure.FormulaID = " & typProduct.FormulaID & vbCrLf
            ' Rows with no units per hour are left out, which keeps the divisions above from
            ' dividing by zero.
            sSQL = sSQL & " AND FML_ProcedureFinProduct.UnitsPerHour > 0 " & vbCrLf
            sSQL = sSQL & " ) AS ProcedureLines ON ProcedureLines.ID = FML_ProcedureFinProduct.ID " & vbCrLf

            ' Runs through ExecTransaction, so within UpdateProduct it is part of that
            ' transaction.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' True when some product points at this WMS product through WMSProductID. Errors and
    ''' exceptions also return True, so an unknown state is reported as linked.
    ''' </summary>
    Public Shared Function IsWMSProductLinkedToIMS(ByVal lWMSProductID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            ' TOP 1 is enough, because only existence matters.
            sSQL = "SELECT TOP 1 ID FROM Product WHERE WMSProductID = " & lWMSProductID
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' True when the principal is active and its customer owns any product with PrincipalID below
    ''' 1, that is, a product not itself owned by a principal. Errors and exceptions also return
    ''' True.
    ''' </summary>
    Public Shared Function DoesPrincipalHaveInventoryProducts(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 Product.ID "
            sSQL = sSQL & " FROM Product "
            sSQL = sSQL & " INNER JOIN Debtor ON Debtor.ID = Product.CustomerID "
            sSQL = sSQL & " INNER JOIN WMS_Principal ON WMS_Principal.CustomerID = Debtor.ID AND WMS_Principal.Active = 1"
            sSQL = sSQL & " WHERE WMS_Principal.ID = " & lPrincipalID
            sSQL = sSQL & " AND Product.PrincipalID < 1 "
            Dim dtsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Loads the base product and returns whether its traceability rule allows a use-by date to be
    ''' entered. An exception returns False.
    ''' </summary>
    Public Shared Function IsTracableByUseBy(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
            bReturn = clsProductTraceability.GetProductTraceabilityRule(typProduct.TraceabilityID, typConnection).UseByDateEnterable
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Same as IsTracableByUseBy, but for whether a manufacture date can be entered.
    ''' </summary>
    Public Shared Function IsTracableByMFGDate(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
            bReturn = clsProductTraceability.GetProductTraceabilityRule(typProduct.TraceabilityID, typConnection).ManufactureDateEnterable
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

#End Region

    ''' <summary>
    ''' Chooses which description GetProductDescription prefers before falling back to the other.
    ''' </summary>
    Public Enum enmProductDescription
        ShortDescription = 1
        LongDescription = 2
    End Enum


End Class
