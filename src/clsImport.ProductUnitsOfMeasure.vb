' Builds the unit-of-measure records for one imported product row. First the product's purchase,
' storage and sales units fall back to its stock-on-hand unit, and shipping falls back to sales.
' Then up to four cls_ProdAltUOM entries are built: one for the base unit and one for each ALT1 to
' ALT3 unit code that is non-zero. Each entry takes principal and saleable defaults from the
' import destination, its per-unit values from the row's template columns, and a derived list
' price date and volume when those are missing. For a product that already has an ID, each entry
' reuses the ID of a stored record with the same unit, and the finished entries replace the
' product's AlternateUnitOfMeasures array.
Imports System.IO
Imports DBConnector
Imports DBConnector.clsDataTypes
Imports CentralHandlerLibrary
Imports CommonLibrary.clsGeneralFunction
Imports DevExpress.Utils
Imports DBStructure.clsBuilders

Partial Public Class clsImport
    Implements IDisposable

#Region "Methods"

#Region "Product Import"
    ''' <summary>
    ''' Fills typProduct's default unit IDs and its AlternateUnitOfMeasures array from drRow, with
    ''' dtImportDate used as the list price date when the row gives none. It relies on the class
    ''' fields _typConnection and _eThisImportDestination being set before it is called.
    ''' </summary>
    Private Sub ProcessAllProductUnitsOfMeasure(ByRef typProduct As cls_Product,
                                                ByRef drRow As DataRowView,
                                                ByVal dtImportDate As DateTime)
        ' Any exception ends processing for this product. If it comes before the final assignment,
        ' the product keeps its earlier AlternateUnitOfMeasures array, even though its unit IDs
        ' may already have been defaulted.
        Try
            ' Distinct unit IDs the product uses, in the order SOH, purchase, storage, sales,
            ' shipping. Because SOH is added first to an empty list, element 0 is always the
            ' stock-on-hand unit.
            Dim lstUsedUomCodes As New List(Of Long)
            ' Collects one entry per non-zero unit line, in line order (base, then ALT1 to ALT3),
            ' and becomes the product's array at the end.
            Dim lstAlternateUnitOfMeasure As New List(Of cls_ProdAltUOM)
            With typProduct

                ' A zero ID means no purchase unit was given. The purchase unit then takes the
                ' stock-on-hand unit's ID, code and description together, so the three stay
                ' consistent.
                If .Purchase_UOMID = 0 Then
                    .Purchase_UOMID = .SOH_UOMID
                    ._Purchase_UOM_Code = ._SOH_UOM_Code
                    ._Purchase_UOM_Description = ._SOH_UOM_Description
                End If

                ' Same fallback for the storage unit: ID, code and description all come from the
                ' stock-on-hand unit.
                If .Storage_UOMID = 0 Then
                    .Storage_UOMID = .SOH_UOMID
                    ._Storage_UOM_Code = ._SOH_UOM_Code
                    ._Storage_UOM_Description = ._SOH_UOM_Description
                End If

                ' Same fallback for the sales unit. It must run before the shipping check below,
                ' which copies the sales unit.
                If .Sales_UOMID = 0 Then
                    .Sales_UOMID = .SOH_UOMID
                    ._Sales_UOM_Code = ._SOH_UOM_Code
                    ._Sales_UOM_Description = ._SOH_UOM_Description
                End If

                ' Shipping falls back to the already defaulted sales unit, and only the ID is
                ' copied. For example, SOH 5, sales 0 and shipping 0 give sales 5 and shipping 5.
                If .Shipping_UOMID = 0 Then
                    .Shipping_UOMID = .Sales_UOMID
                End If

                ' The Contains checks keep repeats out of the list. For example, SOH 5, purchase
                ' 5, storage 5, sales 7 and shipping 7 give [5, 7].
                If Not lstUsedUomCodes.Contains(.SOH_UOMID) Then lstUsedUomCodes.Add(.SOH_UOMID)
                If Not lstUsedUomCodes.Contains(.Purchase_UOMID) Then lstUsedUomCodes.Add(.Purchase_UOMID)
                If Not lstUsedUomCodes.Contains(.Storage_UOMID) Then lstUsedUomCodes.Add(.Storage_UOMID)
                If Not lstUsedUomCodes.Contains(.Sales_UOMID) Then lstUsedUomCodes.Add(.Sales_UOMID)
                If Not lstUsedUomCodes.Contains(.Shipping_UOMID) Then lstUsedUomCodes.Add(.Shipping_UOMID)

                Dim intUOMLine As Integer = 0
                Dim lngThisUOMID As Long

                Do
                    Select Case intUOMLine
                        Case 0
                            ' The base line always uses the stock-on-hand unit, never a column of
                            ' the row.
                            lngThisUOMID = lstUsedUomCodes(intUOMLine)
                        Case 1
                            ' The ALT1 unit code column is passed with lngThisUOMID as its target.
                            ' A zero result makes the check below skip this line.
                            SetValueToDatabaseField(lngThisUOMID, drRow.Row, enumImportTemplateColumnType.ALT1_UOMCode, True)
                        Case 2
                            SetValueToDatabaseField(lngThisUOMID, drRow.Row, enumImportTemplateColumnType.ALT2_UOMCode, True)
                        Case 3
                            SetValueToDatabaseField(lngThisUOMID, drRow.Row, enumImportTemplateColumnType.ALT3_UOMCode, True)
                    End Select

                    If lngThisUOMID <> 0 Then

                        'at this stage we have a valid uomid.
                        'then get the new prodaltuom record, if it exists already
                        'then update the product too.

                        'set the product alternate unit of measure
                        Dim typProductAlternateUnitOfMeasure As New cls_ProdAltUOM

                        With typProductAlternateUnitOfMeasure
                            ' ID 0 marks the entry as new until the existing-record lookup below
                            ' finds a match.
                            .ID = 0
                            .Active = YesNoType.Yes
                            .ProductID = typProduct.ID
                            .UOMID = lngThisUOMID
                            ' The default description is the UNIT_OF_MEASURE parameter's
                            ' description for this unit ID. The row's description column may
                            ' replace it below.
                            .Description = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, lngThisUOMID, ManageParameters.ReturnTypes.Description, False, False)

                            ' The destination sets defaults before any row values are read. Any
                            ' destination other than these two leaves PrincipalID and Saleable as
                            ' the new object has them.
                            Select Case _eThisImportDestination
                                Case enumImportGenDestinationType.IMS_Product
                                    ' IMS products carry principal -1 and start as saleable.
                                    .PrincipalID = -1
                                    .Saleable = YesNoType.Yes
                                Case enumImportGenDestinationType.WMS_Product
                                    ' WMS products inherit the product's principal and start as
                                    ' not saleable.
                                    .PrincipalID = typProduct.PrincipalID
                                    .Saleable = YesNoType.No
                            End Select

                            ' Every line reads the same field set from its own column group. The
                            ' base line sets ConversionQty to 1, while alternate lines read it
                            ' from their ALTn_ConversionQty column.
                            Select Case intUOMLine
                                Case 0
                                    '=================================================================================
                                    ' BASE UOM ONLY
                                    '=================================================================================

                                    .ConversionQty = 1
                                    ' Row values read from here on may override the defaults set
                                    ' above, such as the parameter description.
                                    SetValueToDatabaseField(.Description, drRow.Row, enumImportTemplateColumnType.ProdUOMDescription, True)
                                    SetValueToDatabaseField(.CommodityID, drRow.Row, enumImportTemplateColumnType.CommodityCode, True)
                                    SetValueToDatabaseField(.PrincipalBarcode, drRow.Row, enumImportTemplateColumnType.ProdBarcode, True)
                                    SetValueToDatabaseField(.GTINBarcode, drRow.Row, enumImportTemplateColumnType.ProdGTINBarcode, True)
                                    SetValueToDatabaseField(.SKU, drRow.Row, enumImportTemplateColumnType.ProdSKUCode, True)

                                    SetValueToDatabaseField(.CostPrice, drRow.Row, enumImportTemplateColumnType.ProdUOMCostPrice, True)
                                    ' The row's saleable value only stands for WMS destinations on
                                    ' the base line, because the next line forces IMS back to Yes.
                                    SetValueToDatabaseField(.Saleable, drRow.Row, enumImportTemplateColumnType.ProdSaleable, True)

                                    ' Makes no sense at all to have this coming off a csv,xml or xls import file.
                                    If _eThisImportDestination = enumImportGenDestinationType.IMS_Product Then .Saleable = YesNoType.Yes

                                    ' Price, date, dimension and weight columns for the base unit.
                                    ' The date and volume may still be derived after this Select.
                                    SetValueToDatabaseField(.ListPrice, drRow.Row, enumImportTemplateColumnType.ProdListPrice, True)
                                    SetValueToDatabaseField(.ListPriceDate, drRow.Row, enumImportTemplateColumnType.ProdListPriceDate, True)
                                    SetValueToDatabaseField(.Length, drRow.Row, enumImportTemplateColumnType.ProdLength, True)
                                    SetValueToDatabaseField(.Width, drRow.Row, enumImportTemplateColumnType.ProdWidth, True)
                                    SetValueToDatabaseField(.Height, drRow.Row, enumImportTemplateColumnType.ProdHeight, True)
                                    SetValueToDatabaseField(.Volume, drRow.Row, enumImportTemplateColumnType.ProdVolume, True)
                                    SetValueToDatabaseField(.Weight, drRow.Row, enumImportTemplateColumnType.ProdWeight, True)
                                    SetValueToDatabaseField(.MinFillWeight, drRow.Row, enumImportTemplateColumnType.ProdMinFillWeight, True)
                                    SetValueToDatabaseField(.MaxFillWeight, drRow.Row, enumImportTemplateColumnType.ProdMaxFillWeight, True)
                                    SetValueToDatabaseField(.TargetWeight, drRow.Row, enumImportTemplateColumnType.ProdTargetWeight, True)
                                    SetValueToDatabaseField(.DeclaredWeight, drRow.Row, enumImportTemplateColumnType.ProdDeclaredWeight, True)
                                Case 1
                                    '=================================================================================
                                    ' ALT 1
                                    '=================================================================================

                                    SetValueToDatabaseField(.ConversionQty, drRow.Row, enumImportTemplateColumnType.ALT1_ConversionQty, True)
                                    SetValueToDatabaseField(.Description, drRow.Row, enumImportTemplateColumnType.ALT1_UOMDescription, True)
                                    SetValueToDatabaseField(.CommodityID, drRow.Row, enumImportTemplateColumnType.ALT1_CommodityCode, True)
                                    SetValueToDatabaseField(.PrincipalBarcode, drRow.Row, enumImportTemplateColumnType.ALT1_Barcode, True)
                                    SetValueToDatabaseField(.GTINBarcode, drRow.Row, enumImportTemplateColumnType.ALT1_GTINBarcode, True)
                                    SetValueToDatabaseField(.SKU, drRow.Row, enumImportTemplateColumnType.ALT1_SKUCode, True)

                                    SetValueToDatabaseField(.CostPrice, drRow.Row, enumImportTemplateColumnType.ALT1_CostPrice, True)
                                    SetValueToDatabaseField(.Saleable, drRow.Row, enumImportTemplateColumnType.ALT1_Saleable, True)
                                    SetValueToDatabaseField(.ListPrice, drRow.Row, enumImportTemplateColumnType.ALT1_ListPrice, True)
                                    SetValueToDatabaseField(.ListPriceDate, drRow.Row, enumImportTemplateColumnType.ALT1_ListPriceDate, True)
                                    SetValueToDatabaseField(.Length, drRow.Row, enumImportTemplateColumnType.ALT1_Length, True)
                                    SetValueToDatabaseField(.Width, drRow.Row, enumImportTemplateColumnType.ALT1_Width, True)
                                    SetValueToDatabaseField(.Height, drRow.Row, enumImportTemplateColumnType.ALT1_Height, True)
                                    SetValueToDatabaseField(.Volume, drRow.Row, enumImportTemplateColumnType.ALT1_Volume, True)
                                    SetValueToDatabaseField(.Weight, drRow.Row, enumImportTemplateColumnType.ALT1_Weight, True)
                                    SetValueToDatabaseField(.MinFillWeight, drRow.Row, enumImportTemplateColumnType.ALT1_MinFillWeight, True)
                                    SetValueToDatabaseField(.MaxFillWeight, drRow.Row, enumImportTemplateColumnType.ALT1_MaxFillWeight, True)
                                    SetValueToDatabaseField(.TargetWeight, drRow.Row, enumImportTemplateColumnType.ALT1_TargetWeight, True)
                                    SetValueToDatabaseField(.DeclaredWeight, drRow.Row, enumImportTemplateColumnType.ALT1_DeclaredWeight, True)
                                ' Same field set as ALT1, read from the ALT2 columns, with no IMS
                                ' saleable override.
                                Case 2
                                    '=================================================================================
                                    ' ALT 2
                                    '=================================================================================

                                    SetValueToDatabaseField(.ConversionQty, drRow.Row, enumImportTemplateColumnType.ALT2_ConversionQty, True)
                                    SetValueToDatabaseField(.Description, drRow.Row, enumImportTemplateColumnType.ALT2_UOMDescription, True)
                                    SetValueToDatabaseField(.CommodityID, drRow.Row, enumImportTemplateColumnType.ALT2_CommodityCode, True)
                                    SetValueToDatabaseField(.PrincipalBarcode, drRow.Row, enumImportTemplateColumnType.ALT2_Barcode, True)
                                    SetValueToDatabaseField(.GTINBarcode, drRow.Row, enumImportTemplateColumnType.ALT2_GTINBarcode, True)
                                    SetValueToDatabaseField(.SKU, drRow.Row, enumImportTemplateColumnType.ALT2_SKUCode, True)

                                    SetValueToDatabaseField(.CostPrice, drRow.Row, enumImportTemplateColumnType.ALT2_CostPrice, True)
                                    SetValueToDatabaseField(.Saleable, drRow.Row, enumImportTemplateColumnType.ALT2_Saleable, True)
                                    SetValueToDatabaseField(.ListPrice, drRow.Row, enumImportTemplateColumnType.ALT2_ListPrice, True)
                                    SetValueToDatabaseField(.ListPriceDate, drRow.Row, enumImportTemplateColumnType.ALT2_ListPriceDate, True)
                                    SetValueToDatabaseField(.Length, drRow.Row, enumImportTemplateColumnType.ALT2_Length, True)
                                    SetValueToDatabaseField(.Width, drRow.Row, enumImportTemplateColumnType.ALT2_Width, True)
                                    SetValueToDatabaseField(.Height, drRow.Row, enumImportTemplateColumnType.ALT2_Height, True)
                                    SetValueToDatabaseField(.Volume, drRow.Row, enumImportTemplateColumnType.ALT2_Volume, True)
                                    SetValueToDatabaseField(.Weight, drRow.Row, enumImportTemplateColumnType.ALT2_Weight, True)
                                    SetValueToDatabaseField(.MinFillWeight, drRow.Row, enumImportTemplateColumnType.ALT2_MinFillWeight, True)
                                    SetValueToDatabaseField(.MaxFillWeight, drRow.Row, enumImportTemplateColumnType.ALT2_MaxFillWeight, True)
                                    SetValueToDatabaseField(.TargetWeight, drRow.Row, enumImportTemplateColumnType.ALT2_TargetWeight, True)
                                    SetValueToDatabaseField(.DeclaredWeight, drRow.Row, enumImportTemplateColumnType.ALT2_DeclaredWeight, True)
                                ' Same field set as ALT1, read from the ALT3 columns, with no IMS
                                ' saleable override.
                                Case 3
                                    '=================================================================================
                                    ' ALT 3
                                    '=================================================================================

                                    SetValueToDatabaseField(.ConversionQty, drRow.Row, enumImportTemplateColumnType.ALT3_ConversionQty, True)
                                    SetValueToDatabaseField(.Description, drRow.Row, enumImportTemplateColumnType.ALT3_UOMDescription, True)
                                    SetValueToDatabaseField(.CommodityID, drRow.Row, enumImportTemplateColumnType.ALT3_CommodityCode, True)
                                    SetValueToDatabaseField(.PrincipalBarcode, drRow.Row, enumImportTemplateColumnType.ALT3_Barcode, True)
                                    SetValueToDatabaseField(.GTINBarcode, drRow.Row, enumImportTemplateColumnType.ALT3_GTINBarcode, True)
                                    SetValueToDatabaseField(.SKU, drRow.Row, enumImportTemplateColumnType.ALT3_SKUCode, True)

                                    SetValueToDatabaseField(.CostPrice, drRow.Row, enumImportTemplateColumnType.ALT3_CostPrice, True)
                                    SetValueToDatabaseField(.Saleable, drRow.Row, enumImportTemplateColumnType.ALT3_Saleable, True)
                                    SetValueToDatabaseField(.ListPrice, drRow.Row, enumImportTemplateColumnType.ALT3_ListPrice, True)
                                    SetValueToDatabaseField(.ListPriceDate, drRow.Row, enumImportTemplateColumnType.ALT3_ListPriceDate, True)
                                    SetValueToDatabaseField(.Length, drRow.Row, enumImportTemplateColumnType.ALT3_Length, True)
                                    SetValueToDatabaseField(.Width, drRow.Row, enumImportTemplateColumnType.ALT3_Width, True)
                                    SetValueToDatabaseField(.Height, drRow.Row, enumImportTemplateColumnType.ALT3_Height, True)
                                    SetValueToDatabaseField(.Volume, drRow.Row, enumImportTemplateColumnType.ALT3_Volume, True)
                                    SetValueToDatabaseField(.Weight, drRow.Row, enumImportTemplateColumnType.ALT3_Weight, True)
                                    SetValueToDatabaseField(.MinFillWeight, drRow.Row, enumImportTemplateColumnType.ALT3_MinFillWeight, True)
                                    SetValueToDatabaseField(.MaxFillWeight, drRow.Row, enumImportTemplateColumnType.ALT3_MaxFillWeight, True)
                                    SetValueToDatabaseField(.TargetWeight, drRow.Row, enumImportTemplateColumnType.ALT3_TargetWeight, True)
                                    SetValueToDatabaseField(.DeclaredWeight, drRow.Row, enumImportTemplateColumnType.ALT3_DeclaredWeight, True)
                            End Select

                            ' Applies to every line after its columns are read. A list price date
                            ' before 1900, such as an unset DateTime whose year is 1, becomes the
                            ' import date with its time dropped.
                            If .ListPriceDate.Year < 1900 Then .ListPriceDate = dtImportDate.Date
                            ' Volume is derived only when it was not supplied and all three
                            ' dimensions are non-zero, rounded to 6 decimals. For example, 0.5 x
                            ' 0.4 x 0.3 gives 0.06; if any dimension is zero, the volume stays 0.
                            If .Volume = 0 And (.Length <> 0 And .Width <> 0 And .Height <> 0) Then .Volume = gcmlFunction.RoundNumber(.Length * .Width * .Height, 6)

                        End With

                        ' The inner With has ended, so .ID here is the product's ID. Only a
                        ' product already stored (ID above zero) can have existing unit records to
                        ' match.
                        If .ID > 0 Then
                            ' Looks up the stored record for this product ID and the current
                            ' line's unit ID.
                            Dim typExistingProdUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(.ID,
                                                                                                             _typConnection,
                                                                                                             lngThisUOMID)
                            ' On a match, the entry carries the stored ID so it refers to that
                            ' record. Otherwise its ID stays 0, as set above.
                            If typExistingProdUOM.ID > 0 Then
                                typProductAlternateUnitOfMeasure.ID = typExistingProdUOM.ID
                            End If
                        End If

                        ' Entries are added in line order, so the base unit entry comes first when
                        ' its unit ID is non-zero.
                        lstAlternateUnitOfMeasure.Add(typProductAlternateUnitOfMeasure)
                    End If
                    intUOMLine += 1
                Loop Until intUOMLine > 3

                ' Replaces, rather than merges with, any array the product already held. If every
                ' line had unit 0, the array is empty.
                .AlternateUnitOfMeasures = lstAlternateUnitOfMeasure.ToArray()

            End With

        Catch ex As Exception
            ' Reports the failure with this method's name and critical style, then returns
            ' normally, so the caller gets no exception.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#End Region
End Class
