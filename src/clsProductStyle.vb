' Reads and writes product style records and keeps the style's per-size and per-colour line
' products in step with them. A style is edited as a template cls_Product: insert and update first
' map it onto a cls_ProductStyle through PopulateStyleFromProduct and write that record. They then
' turn each ProductStyleLine into its own product through GetProductFromStyle, whose code and
' description come from format strings filled in by PopulateMessageVariables. SQL is built as text
' by the GetSQL_* helpers and run through typConnection.dbcConnector. A transaction is opened,
' committed or rolled back only when bWithinTxn is False; otherwise the caller owns it. Errors go
' to chlHandler.Err_Handler, and the method then returns a default value instead of throwing.
Imports CentralHandlerLibrary
Imports System.Reflection
Imports DBConnector
Imports AdvancedTextBox
Imports CommonLibrary
Imports ManageParameters

Public Class clsProductStyle
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Builds a cls_ProductStyle from row iRow of the dataset's first table. An error result, an
    ''' empty dataset or an exception all give back a blank or partly filled object, so the return
    ''' value alone cannot tell "not found" from "found". If iRow is past the last row, the
    ''' exception is caught and a blank object is returned after the error is reported.
    ''' </summary>
    Public Shared Function Populate_ProductStyle(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_ProductStyle
        Dim typProductStyle As New cls_ProductStyle
        Try
            ' As used in this file, DatasetIsEmpty returns -1 on error and 0 when there are rows
            ' (a row is read in that case). Any other value, such as 1 for no rows, falls through
            ' and leaves the object blank.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case Is = -1
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Is = 0
                    Dim dtrRow As System.Data.DataRow = dtsDataset.Tables(0).Rows(iRow)

                    typProductStyle.ID = dtrRow("ID")
                    typProductStyle.Code = dtrRow("Code").ToString
                    typProductStyle.Description = dtrRow("Description").ToString
                    typProductStyle.Active = dtrRow("Active")
                    ' DateCreated and LastUpdated may be NULL and then keep their defaults. The
                    ' other columns are read without a DBNull check, so a NULL in any of them
                    ' throws and is handled by the Catch.
                    If Not IsDBNull(dtrRow("DateCreated")) Then
                        typProductStyle.DateCreated = dtrRow("DateCreated")
                    End If
                    typProductStyle.CreatedByID = dtrRow("CreatedByID")
                    If Not IsDBNull(dtrRow("LastUpdated")) Then
                        typProductStyle.LastUpdated = dtrRow("LastUpdated")
                    End If
                    typProductStyle.LastUserID = dtrRow("LastUserID")
                    dtrRow = Nothing

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProductStyle
    End Function

    ''' <summary>
    ''' Saves an edited style in this order: the style row, then each line, then the code and
    ''' description format parameters. Lines with ProductID 0 are inserted as new products. Other
    ''' lines are rewritten from the template, and their alternate UOMs, description, reporting
    ''' groups and kit items are updated. Any failure clears bOK, and every later step is then
    ''' skipped.
    ''' </summary>
    Public Shared Function UpdateProductStyle(ByVal typProduct As cls_Product,
                                        ByVal typConnection As clsConnectionVars,
                                        ByVal bWithinTxn As Boolean) As Boolean

        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The style's ID comes from typProduct.ProductStyleID, so the template product must
            ' already carry the ID of the style being updated.
            Dim typParentProduct As cls_ProductStyle = PopulateStyleFromProduct(typProduct, typConnection)
            Dim typChildProduct As cls_Product
            ' Only a caller that passes bWithinTxn = False gets its own transaction. Otherwise
            ' every statement below joins the caller's transaction, and committing or rolling back
            ' is left to the caller.
            If Not bWithinTxn Then
                Call typConnection.dbcConnector.BeginTransaction()
            End If

            sSQL = GetSQL_Update_ProductStyle(typParentProduct, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            For Each typLine As cls_ProductStyleLine In typProduct.ProductStyleLines
                If Not bOK Then Exit For ' The style update failed, so no line product is written.

                If typLine.ProductID = 0 Then
                    'Insert Product - This was a new product within the Product Style record
                    typChildProduct = GetProductFromStyle(typProduct, typParentProduct, typLine, typConnection)
                    bOK = clsProduct.InsertProduct(typChildProduct, typConnection, True, Nothing, False, False)
                    If Not bOK Then
                        Exit For
                    End If
                    ' The new product ID is written back to the line, so a later save of the same
                    ' lines takes the update branch instead of inserting again.
                    typLine.ProductID = typChildProduct.ID
                Else
                    ' The child is rebuilt from the template, which sets ID 0. The real ID and the
                    ' line's own Active flag are then put back so that the UPDATE targets the
                    ' existing product.
                    typChildProduct = GetProductFromStyle(typProduct, typParentProduct, typLine, typConnection)
                    typChildProduct.ID = typLine.ProductID
                    typChildProduct.Active = typLine.Active
                    typChildProduct.ProductStyleID = typProduct.ProductStyleID
                    sSQL = clsProduct.GetSQL_Update_Product(typChildProduct, "", typConnection)
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' Deactivating a line also deactivates every WMS_ProdWH row for that product.
                    ' Reactivating a line does not turn those rows back on here.
                    If bOK And typLine.Active = YesNoType.No Then
                        sSQL = "UPDATE WMS_ProdWH SET Active = " & YesNoType.No & " WHERE ProductID = " & typLine.ProductID
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If
                    If bOK Then
                        ' Only template UOMs whose UOMID is a key in this line's Barcodes are
                        ' written. The template's cls_ProdAltUOM objects are themselves changed,
                        ' so each line overwrites the ProductID and GTIN set by the line before
                        ' it.
                        For Each typAltUOM As cls_ProdAltUOM In typProduct.AlternateUnitOfMeasures
                            If typLine.Barcodes.ContainsKey(typAltUOM.UOMID) Then
                                typAltUOM.ProductID = typLine.ProductID
                                typAltUOM.GTINBarcode = typLine.Barcodes(typAltUOM.UOMID)

                                ' T-SQL upsert keyed on product and UOM. For example, with
                                ' ProductID 42 and UOMID 3: if a ProdAltUOM row with ID 7 exists,
                                ' @ProdAltUOMID is 7 and that row is updated through the variable.
                                ' If no row exists, the variable is NULL and a new row is
                                ' inserted.
                                sSQL = " DECLARE @ProdAltUOMID AS Bigint " & vbNewLine
                                sSQL &= " SET @ProdAltUOMID = (SELECT ID FROM ProdAltUOM WHERE ProductID = " & typLine.ProductID & " AND UOMID = " & typAltUOM.UOMID & ") "
                                sSQL &= "IF @ProdAltUOMID IS NOT NULL" & vbNewLine
                                sSQL &= " BEGIN " & vbNewLine
                                sSQL &= clsProdAltUOM.GetSQL_Update_ProdAltUOM(typAltUOM, typConnection, "@ProdAltUOMID") & vbNewLine
                                sSQL &= " END  " & vbNewLine
                                sSQL &= " ELSE " & vbNewLine
                                sSQL &= " BEGIN " & vbNewLine
                                sSQL &= clsProdAltUOM.GetSQL_Insert_ProdAltUOM(typAltUOM, "", typConnection) & vbNewLine
                                sSQL &= " END " & vbNewLine

                                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                                If Not bOK Then
                                    ' This exits only the UOM loop. The False bOK then skips
                                    ' UpdateOtherChildGroups and ends the outer loop at the check
                                    ' below.
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' Description, reporting group and kit updates run only for existing lines. A
                    ' newly inserted line gets its data through the clone passed to InsertProduct.
                    If bOK Then
                        bOK = UpdateOtherChildGroups(typProduct, typChildProduct, typConnection)
                    End If
                    If Not bOK Then
                        Exit For
                    End If
                End If
            Next
            ' Two UPDATEs sent as one batch store the style code format and description format in
            ' the PRODUCT_STYLE_FORMAT parameters. The "Description <>" condition leaves a
            ' parameter untouched, LastUpdated included, when its format has not changed.
            sSQL = "UPDATE Param SET Description = " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleCodeFormat)
            sSQL &= ", LastUpdated = GetDate(), USerID = " & typConnection.chlHandler.UserID
            sSQL &= " FROM Param WHERE Param = " & typConnection.dbcConnector.Str2SQL("PRODUCT_STYLE_FORMAT")
            sSQL &= " AND Code = " & typConnection.dbcConnector.Str2SQL("CODE_FORMAT")
            sSQL &= " AND Description <> " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleCodeFormat) & vbNewLine
            sSQL &= "UPDATE Param SET Description = " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleDescriptionFormat)
            sSQL &= ", LastUpdated = GetDate(), USerID = " & typConnection.chlHandler.UserID
            sSQL &= " FROM Param WHERE Param = " & typConnection.dbcConnector.Str2SQL("PRODUCT_STYLE_FORMAT")
            sSQL &= " AND Code = " & typConnection.dbcConnector.Str2SQL("DESCRIPTION_FORMAT")
            sSQL &= " AND Description <> " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleDescriptionFormat)

            ' The format batch runs even when there are no lines, but only if the style and every
            ' line were saved successfully.
            If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bWithinTxn Then
                If bOK Then
                    bOK = typConnection.dbcConnector.CommitTransaction()
                End If
                ' bOK can be False here because an earlier step failed or because the commit
                ' itself failed. Both cases roll back and report the connector's stored error.
                If Not bOK Then
                    ' Roll back on failure.
                    Call typConnection.dbcConnector.RollbackTransaction()

                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' On an exception, rollback happens only for a transaction this method opened. A
            ' caller holding the transaction must roll back on the False return itself.
            If Not bWithinTxn Then
                ' Roll back on failure.
                Call typConnection.dbcConnector.RollbackTransaction()
            End If
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Copies the template's description contents, reporting groups and kit items onto one existing
    ''' child product. It returns False when the description or reporting group save fails, or when
    ''' an exception is caught.
    ''' </summary>
    Private Shared Function UpdateOtherChildGroups(ByVal typParentProd As cls_Product, ByVal typChildProduct As cls_Product, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' Update Descriptions
            typChildProduct.ProductDescription = clsProductDescription.GetProductDescription(typChildProduct.ID, typConnection)
            typChildProduct.ProductDescription.FileContents = typParentProd.ProductDescription.FileContents
            typChildProduct.ProductDescription.ProductID = typChildProduct.ID
            If Not clsProductDescription.SaveProductDescription(typChildProduct.ProductDescription, typConnection) Then
                Return False
            End If

            ' Update Reporting Groups
            For Each typGroup As cls_ProdReportGroup In typParentProd.ReportingGroups
                ' The template's reporting groups are relabelled with the child's ID before
                ' SaveProductGroups is called with the child product. They are relabelled again
                ' for every line.
                typGroup.ProductID = typChildProduct.ID
            Next
            If Not clsProdReportGroup.SaveProductGroups(typChildProduct, typConnection) Then
                Return False
            End If


            ' Update Kit Items
            If typParentProd.IsKitProduct = YesNoType.Yes AndAlso typParentProd.KitProducts.Length > 0 Then
                For Each typKitProduct As cls_ProdKitProd In typParentProd.KitProducts
                    typKitProduct.ProductID = typChildProduct.ID ' Set Parent ID
                    If typKitProduct.KitProductID > 0 Then
                        ' Found - Update
                        If typKitProduct.ID > 0 Then
                            sSQL &= clsProdKitProd.GetSQL_Update_ProdKitProd(typKitProduct, typConnection)
                        Else
                            ' Not Found - Insert
                            sSQL &= clsProdKitProd.GetSQL_Insert_ProdKitProd(typKitProduct, typConnection)
                        End If
                    Else
                        If typKitProduct.ID > 0 Then
                            typKitProduct.ProductID = 0
                            sSQL &= clsProdKitProd.GetSQL_Update_ProdKitProd(typKitProduct, typConnection)
                        End If
                    End If
                Next
                Call typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            Return True

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Derives one line product from the template. The template is cloned and ID is set to 0 so it
    ''' counts as a new product. Code and LongDescription are rendered from the style formats, and
    ''' size, colour and style IDs come from the line. If the clone throws, the blank cls_Product
    ''' created at the start is returned instead.
    ''' </summary>
    Private Shared Function GetProductFromStyle(ByVal typProduct As cls_Product,
                                                typProductStyle As cls_ProductStyle,
                                                ByVal typLine As cls_ProductStyleLine,
                                                ByVal typConnection As clsConnectionVars) As cls_Product
        Dim typChildProduct As New cls_Product
        Try
            typChildProduct = typProduct.Clone
            typChildProduct.ID = 0
            typChildProduct.Code = PopulateMessageVariables(typProduct._ProductStyleCodeFormat,
                                                            typProductStyle,
                                                            typLine.SizeID,
                                                            typLine.ColourID, typConnection)
            typChildProduct.LongDescription = PopulateMessageVariables(typProduct._ProductStyleDescriptionFormat,
                                                                       typProductStyle,
                                                                       typLine.SizeID,
                                                                       typLine.ColourID, typConnection)
            typChildProduct.ProductSizeID = typLine.SizeID
            typChildProduct.ProductColourID = typLine.ColourID
            typChildProduct.ProductStyleID = typProductStyle.ID
            ' Alternate UOM IDs and ProductIDs are cleared so the child's UOMs carry no link to
            ' the template's rows. A UOM with no barcode for this line keeps the GTIN copied from
            ' the template.
            For Each typAltUOM As cls_ProdAltUOM In typChildProduct.AlternateUnitOfMeasures
                typAltUOM.ID = 0
                typAltUOM.ProductID = 0
                If typLine.Barcodes.ContainsKey(typAltUOM.UOMID) Then
                    typAltUOM.GTINBarcode = typLine.Barcodes(typAltUOM.UOMID)
                End If
            Next
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChildProduct
    End Function

    ''' <summary>
    ''' Creates a new style and one product for each line, all in one transaction unless the caller
    ''' supplies one. When auto-numbering applies, a SQL prefix generates the style code on the
    ''' server. After the insert, the identity and the stored code are read back so that each line
    ''' product's code can use the final style code.
    ''' </summary>
    Public Shared Function InsertProductStyle(ByVal typStyleProduct As cls_Product,
                                              ByVal typConnection As clsConnectionVars,
                                              ByVal bWithinTxn As Boolean) As Boolean

        Dim bOK As Boolean = False
        Dim sSQL As String = ""
        Dim sProductCodeSQL As String = ""
        Dim typProductStyle As New cls_ProductStyle
        Try

            typProductStyle = PopulateStyleFromProduct(typStyleProduct, typConnection)

            ' if auto generate
            ' get general code for Product
            ' assign to SQL

            Dim typAutoGenObj As New clsDefaultValueVar(typConnection, "PRODUCT")
            ' The stored default is compared as a number with the Yes value. A missing or
            ' non-numeric setting gives Val 0, which counts as Yes only if clsYesNoVar.Yes also
            ' gives 0.
            Dim bAutoGenerateProductCode As Boolean = Val(typAutoGenObj.GetValue("AUTO_GENERATE_PRODUCT_CODE",
                                                                                 clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection)
            ' A code is generated only when the user left it blank. For example, Code "" with the
            ' setting on builds the prefix, while Code "TSH" keeps "TSH" even with the setting on.
            If typProductStyle.Code = "" And bAutoGenerateProductCode Then
                Dim typParam As cls_Param = clsParamVar.GetClass(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "PRODUCT", False)
                ' NumField2 of the PRODUCT AUTO_NUMBER parameter is the lower bound passed to both
                ' number generators, so product and style codes are drawn from at or above the
                ' same starting value.
                Dim lNextProductNumber As Long = CLng(clsParam.GetParam(typParam.ID, typParam.Param, typConnection.chlHandler).NumField2)

                sProductCodeSQL = "DECLARE @ProductCode AS Nvarchar(20)"
                sProductCodeSQL &= " SET @ProductCode = ("
                sProductCodeSQL &= clsCommonFunctions.GenerateNumber(typConnection, "PRODUCT", "", "", False, "AND [Code] >= " & typConnection.dbcConnector.Str2SQL(lNextProductNumber), 0, False)
                sProductCodeSQL &= " ) "
                sProductCodeSQL &= vbNewLine

                sProductCodeSQL &= "DECLARE @ProductStyleCode AS Nvarchar(20)"
                sProductCodeSQL &= " SET @ProductStyleCode = ("
                sProductCodeSQL &= clsCommonFunctions.GenerateNumber(typConnection, "PRODUCT_STYLE", "", "", False, "AND [Code] >= " & typConnection.dbcConnector.Str2SQL(lNextProductNumber), 0, False)
                sProductCodeSQL &= " ) "
                sProductCodeSQL &= vbNewLine

                ' The larger of the next product code and the next style code becomes the style
                ' code. The comparison is between nvarchar values, so it is a string comparison.
                ' For example, "000120" against "000118" gives "000120".
                sProductCodeSQL &= "SELECT @ProductStyleCode = CASE WHEN @ProductCode > @ProductStyleCode THEN @ProductCode ELSE @ProductStyleCode END"
                sProductCodeSQL &= vbNewLine
            End If

            If Not bWithinTxn Then
                Call typConnection.dbcConnector.BeginTransaction()
            End If

            sSQL = GetSQL_Insert_ProductStyle(typProductStyle, typConnection, sProductCodeSQL)

            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bOK Then
                ' Identity is read straight after the insert so it refers to the new ProductStyle
                ' row. The template product also takes this ID so the caller can see which style
                ' was created.
                typProductStyle.ID = typConnection.dbcConnector.Identity
                typStyleProduct.ID = typProductStyle.ID

                If bAutoGenerateProductCode Then
                    ' get new autogen code
                    typProductStyle.Code = GetProductStyle(typProductStyle.ID, typConnection).Code
                End If
            End If

            Dim typLineProduct As cls_Product
            ' Create the individual products
            For Each typLine As cls_ProductStyleLine In typStyleProduct.ProductStyleLines
                ' Once bOK is False, the loop stops and the remaining lines keep ProductID 0.
                If Not bOK Then Exit For ' The style insert failed, so no line product is written.
                typLineProduct = GetProductFromStyle(typStyleProduct, typProductStyle, typLine, typConnection)
                bOK = clsProduct.InsertProduct(typLineProduct, typConnection, True, Nothing, False, False)
                If Not bOK Then
                    Exit For
                End If
                ' The new product ID is written back onto the line so the form can use it.
                typLine.ProductID = typLineProduct.ID  ' to set at form level
            Next


            If Not bWithinTxn Then
                If bOK Then
                    bOK = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bOK Then
                    typConnection.dbcConnector.RollbackTransaction()

                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The error is cleared after it has been reported, so it is not reported again
                    ' by a later call on the same connector.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            If Not bWithinTxn Then
                ' Roll back on failure.
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try

        Return bOK
    End Function
    ''' <summary>
    ''' Maps the template product onto a style record. A zero UpdatedByID or CreatedByID falls back
    ''' to the current user, so new styles always get a non-zero user. On an exception, the partly
    ''' filled object is returned.
    ''' </summary>
    Private Shared Function PopulateStyleFromProduct(ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars) As cls_ProductStyle
        Dim typProductStyle As New cls_ProductStyle
        Try
            With typProductStyle
                .ID = typProduct.ProductStyleID
                .Code = typProduct.Code
                .Description = typProduct.LongDescription
                .LastUpdated = typProduct.LastUpdated
                .LastUserID = typProduct.UpdatedByID
                If .LastUserID = 0 Then
                    .LastUserID = typConnection.chlHandler.UserID
                End If
                .DateCreated = typProduct.DateCreated
                .CreatedByID = typProduct.CreatedByID
                If .CreatedByID = 0 Then
                    .CreatedByID = typConnection.chlHandler.UserID
                End If
                .Active = typProduct.Active


            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductStyle
    End Function
    ''' <summary>
    ''' Renders a format string by replacing style, colour and size placeholders. Colour and size
    ''' codes and descriptions are looked up in the PRODUCT_COLOUR and PRODUCT_SIZE parameters by
    ''' ID. For example, "&lt;&lt;STYLE_CODE&gt;&gt;-&lt;&lt;SIZE_CODE&gt;&gt;" with style code
    ''' "TSH" and a size whose code is "L" gives "TSH-L". All four lookups run on every call,
    ''' whether or not their placeholder appears. sFormat itself is not changed.
    ''' </summary>
    Public Shared Function PopulateMessageVariables(ByRef sFormat As String,
                                                    ByVal typProductStyle As cls_ProductStyle,
                                                    ByVal lSizeID As Long,
                                                    ByVal lColourID As Long,
                                                    ByVal typConnection As clsConnectionVars) As String
        Try

            Dim sb As New System.Text.StringBuilder(sFormat)
            sb.Replace("<<STYLE_CODE>>", typProductStyle.Code)
            sb.Replace("<<STYLE_DESCRIPTION>>", typProductStyle.Description)
            sb.Replace("<<COLOUR_CODE>>", clsParamVar.GetValue(typConnection, "PRODUCT_COLOUR", ReturnTypes.ID, lColourID, ReturnTypes.Code, False, False))
            sb.Replace("<<COLOUR_DESCRIPTION>>", clsParamVar.GetValue(typConnection, "PRODUCT_COLOUR", ReturnTypes.ID, lColourID, ReturnTypes.Description, False, False))
            sb.Replace("<<SIZE_CODE>>", clsParamVar.GetValue(typConnection, "PRODUCT_SIZE", ReturnTypes.ID, lSizeID, ReturnTypes.Code, False, False))
            sb.Replace("<<SIZE_DESCRIPTION>>", clsParamVar.GetValue(typConnection, "PRODUCT_SIZE", ReturnTypes.ID, lSizeID, ReturnTypes.Description, False, False))

            Return sb.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the style INSERT. DateCreated and LastUpdated always use the server's GetDate, so the
    ''' object's date fields are ignored. If building the SQL fails, a call to LogCriticalError
    ''' naming this method is returned in its place, so the caller still gets a runnable statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProductStyle(ByVal typProductStyle As cls_ProductStyle,
                                        ByVal typConnection As clsConnectionVars,
                                        ByVal sProductCodeSQL As String) As String

        Dim sSQL As String = ""
        Try
            With typProductStyle
                ' A non-empty sProductCodeSQL must declare @ProductStyleCode, as the prefix from
                ' InsertProductStyle does. It is both placed in front of the INSERT and used as
                ' the Code value.
                If sProductCodeSQL <> "" Then
                    sSQL &= sProductCodeSQL & vbNewLine
                End If
                sSQL &= " INSERT INTO [ProductStyle] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Active] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                If sProductCodeSQL <> "" Then
                    sSQL &= "  @ProductStyleCode "
                Else
                    sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                End If

                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .Active
                sSQL &= ", GetDate() "
                sSQL &= ", " & .CreatedByID
                sSQL &= ", getdate() "
                sSQL &= ", " & .LastUserID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Updates Code, Description, Active and LastUserID by ID, with LastUpdated set to server time.
    ''' DateCreated and CreatedByID are never changed by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Update_ProductStyle(ByVal typProductStyle As cls_ProductStyle,
                                        ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typProductStyle
                sSQL = " UPDATE [ProductStyle] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Deletes only the style row by ID. The line products that reference the style are not touched
    ''' by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ProductStyle(ByVal typProductStyle As cls_ProductStyle,
                                        ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [ProductStyle] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typProductStyle.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function


    ''' <summary>
    ''' sCondition is appended as-is right after the FROM clause, so it must start with a space and
    ''' its own keyword, for example " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_ProductStyle(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [Active] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "

            sSQL &= " FROM [ProductStyle] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetProductStyle(ByVal lProductStyleID As Long, ByVal typConnection As clsConnectionVars) As cls_ProductStyle
        Dim typProductStyle As New cls_ProductStyle
        Try
            ' Calls the search-clause overload with an ID filter. An ID that does not exist gives
            ' a blank style.
            typProductStyle = GetProductStyle(" WHERE [ID] = " & lProductStyleID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductStyle
    End Function
    ''' <summary>
    ''' Only row 0 of the result is used, so when several styles match the clause, the first row
    ''' returned is the one kept.
    ''' </summary>
    Public Shared Function GetProductStyle(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ProductStyle
        Dim typProductStyle As New cls_ProductStyle
        Try
            Dim sSQL As String = ""
            Dim dtsProductStyles As System.Data.DataSet
            sSQL = GetSQL_ProductStyle(typConnection, sSearchClause)
            dtsProductStyles = typConnection.dbcConnector.GetDataSet(sSQL)

            typProductStyle = clsProductStyle.Populate_ProductStyle(dtsProductStyles, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductStyle
    End Function
    ''' <summary>
    ''' Returns True when a style other than lExceptID already uses sCode. When editing, pass the
    ''' record's own ID so that its current code does not count as a duplicate. When inserting,
    ''' leave the default of 0.
    ''' </summary>
    Public Shared Function IsExist_ProductStyle(ByVal sCode As String,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bResponse As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsProductStyleCount As System.Data.DataSet
            sSQL = GetSQL_ProductStyle(typConnection, " WHERE [Code] = " &
                                       typConnection.dbcConnector.Str2SQL(sCode) &
                                       " AND [ID] <> " & lExceptID)
            dtsProductStyleCount = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProductStyleCount)
                Case Is = -1
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Is = 0
                    Return True
                Case Is = 1
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResponse
    End Function

    ''' <summary>
    ''' Gives the template product for editing a style: one product with this ProductStyleID, loaded
    ''' through clsProduct.GetProduct, with the style's code, description, active flag and audit
    ''' fields laid over it. It returns Nothing on an exception.
    ''' </summary>
    Public Shared Function GetProductStyleProductDetails(ByVal lProductStyleID As Long, typConnection As clsConnectionVars) As cls_Product
        Try
            Dim typProduct = clsProduct.GetProduct(typConnection, "WHERE ProductStyleID = " & lProductStyleID, True, True)
            Dim typProductStyle = clsProductStyle.GetProductStyle(lProductStyleID, typConnection)
            typProduct.Code = typProductStyle.Code
            typProduct.LongDescription = typProductStyle.Description
            typProduct.Active = typProductStyle.Active
            typProduct.LastUpdated = typProductStyle.LastUpdated
            typProduct.CreatedByID = typProductStyle.CreatedByID
            typProduct.UpdatedByID = typProductStyle.LastUserID
            Return typProduct
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lookup for the advanced text box. It searches the ProductStyle table on its Code and
    ''' Description columns and returns the match through the ByRef arguments.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "ProductStyle", "Code", "Description", False, "", chlHandler, "")
        Catch ex As Exception
            Call chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Function GetProductStyleSalesUOM(ByVal lProductStyleID As Long, ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim sSQL As String = ""
            ' TOP 1 with no ORDER BY, so when the style's products differ, the Sales_UOMID of any
            ' one of them may be returned.
            sSQL = "SELECT TOP 1 Product.Sales_UOMID FROM Product WHERE ProductStyleID = " & lProductStyleID

            Dim dtsProduct As System.Data.DataSet
            dtsProduct = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProduct)
                Case Is = -1
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Is = 0
                    ' The column value is converted to Long for the return. Zero is returned when
                    ' no product has this style or when the query fails.
                    Return dtsProduct.Tables(0).Rows(0).Item("Sales_UOMID")

                Case Is = 1

            End Select


            Return 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try
    End Function
End Class
