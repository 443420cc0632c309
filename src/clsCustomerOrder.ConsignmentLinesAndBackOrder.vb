' Rebuilds a transport consignment's lines and per-unit item lines from a customer order, and
' creates a back order from an order's outstanding quantities. Both consignment builders first
' load the consignment's stored lines and item rows. They reuse those records by position, append
' new ones when the order needs more, and put the IDs of surplus records into DeletedLines and
' DeletedItemLines. One builder works from customer order lines and derives quantities, units of
' measure, weights, volumes and pallet spaces from product data and order defaults. The other
' works from shipment detail rows keyed by package type. CreateBackOrder calls PopulateBackOrder
' to clone the order with only its back-ordered lines, then inserts the clone.
Imports AdvancedTextBox.clsAdvancedTextBox
Imports CentralHandlerLibrary.CentralHandlerLibrary
Imports System.Data.SqlClient
Imports System.Reflection
Imports Winsock.Winsock
Imports DBConnector
Imports ICS_Grid.ICSGrid
Imports ICS_Security.ICS_Security.clsSecurityVar
Imports CommonLibrary.clsCommonFunction
Imports ICS_Enums.GlobalVariables

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Maps each non-deleted customer order line onto a consignment line, reusing stored lines in
    ''' order, and splits each line into one item line per unit. Returns True on success; on any
    ''' exception the connection's error handler runs and False is returned, leaving the consignment
    ''' partly rebuilt.
    ''' </summary>
    Private Shared Function PopulateConsignmentLines(typConsignment As cls_TMS_Consignment, typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars, typCustOrderDefs As clsDefaultValueVar) As Boolean
        Try
            Dim intCnt As Integer
            Dim intItemCnt As Integer
            Dim objConsignmentLine As cls_TMS_ConsignmentLine = Nothing
            Dim objConsignmentItemLine As cls_TMS_CNItemLine = Nothing
            Dim objProdAltUOM As cls_ProdAltUOM = Nothing
            Dim objProdAltUOM_Shipping As cls_ProdAltUOM = Nothing
            Dim dvItemLines As DataView
            Dim blnItemLinesExist As Boolean
            Dim decTotalWght As Decimal
            Dim decTotalCubic As Decimal
            Dim intItemNo As Integer = 0
            Dim intLineNo As Integer = 0
            Dim decItemQty As Decimal
            Dim decUnitQty As Decimal
            Dim decShippingUOMConvQty As Decimal
            Dim intShipUOMType As Long
            Dim decBaseItemQty As Decimal

            Dim intCalcPalletSpaces As Boolean = False
            Dim intProductUOMType As Long
            Dim intPalletSpaceUOMID As Long
            Dim decPalletSpaces As Decimal
            Dim enmConsignBarcodeFormat As clsConsignmentBarcode.enumConsignmentBarcodeFormat
            Dim intSubConIndicator As Boolean = False
            Dim objProduct As cls_Product = Nothing
            Dim intFreightType As Long

            Dim intUseShipUOM As Boolean = False
            Dim intHideShipUOM As Boolean = False
            Dim intMandateShipUOM As Boolean = False

            Dim intObjParams As ManageParameters.cls_Param = Nothing
            Dim intCalcPallSpacesQtyShip As Boolean = False
            Dim intCalcPSQtyShipProdUOMType As Long
            Dim intCalcPSQtyShipProdUOMID As Long

            ' The shipment UOM type ID is compared later with the shipping UOM's NumField1 to
            ' decide whether a hidden shipping UOM forces rounding up to whole shipping units.
            intShipUOMType = typConnection.prmParameters.GetParamID("UOM_TYPE", ManageParameters.SearchParam_Types.Description, eUOMType.Shipment, ManageParameters.SearchParam_SortByTypes.ID)

            ' The three flags nest: hide is only read when use is Yes, and mandate is only read
            ' when hide is also set. A mandatory setting on its own therefore has no effect.
            If typCustOrderDefs.GetValue_DefaultValue("USE_SHIPPING_UOM") = clsYesNoVar.Yes(typConnection) Then
                intUseShipUOM = True
                If typCustOrderDefs.GetValue_HideValue("USE_SHIPPING_UOM") Then
                    intHideShipUOM = True
                    If typCustOrderDefs.GetValue_MandatoryValue("USE_SHIPPING_UOM") Then
                        intMandateShipUOM = True
                    End If
                End If
            End If

            ' Pallet spaces need a unit-of-measure ID of the pallet type. That ID is found in two
            ' steps: first the pallet UOM type ID, then the UNIT_OF_MEASURE parameter that carries
            ' it.
            If typCustOrderDefs.GetValue_DefaultValue("POPULATE_PALLET_SPACES") = clsYesNoVar.Yes(typConnection) Then
                intCalcPalletSpaces = True
                intProductUOMType = typConnection.prmParameters.GetParamID("UOM_TYPE", ManageParameters.SearchParam_Types.Description, eUOMType.Pallet, ManageParameters.SearchParam_SortByTypes.ID)
                intPalletSpaceUOMID = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.Description, intProductUOMType, ManageParameters.SearchParam_SortByTypes.ID)
            End If

            ' When set, this path runs after the pallet-space block for each line and overwrites
            ' its result, using the base UOM conversion and the line's item count.
            If typCustOrderDefs.GetValue_DefaultValue("CALC_PALLET_SPACES_QTY_SHIPPED") = clsYesNoVar.Yes(typConnection) Then
                intCalcPallSpacesQtyShip = True
                intCalcPSQtyShipProdUOMType = typConnection.prmParameters.GetParamID("UOM_TYPE", ManageParameters.SearchParam_Types.Description, eUOMType.Base, ManageParameters.SearchParam_SortByTypes.ID)
                intCalcPSQtyShipProdUOMID = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.Description, intCalcPSQtyShipProdUOMType, ManageParameters.SearchParam_SortByTypes.ID)
            End If

            ' Stored consignment lines are loaded so they can be updated in place by position;
            ' their IDs stay on the reused records.
            typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, typConnection)

            ' All item rows of the consignment are loaded once. Each consignment line later
            ' narrows this view with RowFilter. If there are no rows at all, no item lines are
            ' built for any line.
            dvItemLines = clsCNItemLine.GetConsignmentItems(typConsignment.ID, typConnection)
            blnItemLinesExist = (dvItemLines.Count > 0)

            enmConsignBarcodeFormat = clsConsignmentBarcode.enumConsignmentBarcodeFormat.undefined
            ' A subcontractor label form ID above zero switches barcode generation to the
            ' subcontractor format. The format variable passed here is what GenerateBarcode later
            ' receives.
            If clsConsignment.GetConsignmentSubcontractorConsignmentLabelPrintFormID(typConsignment.ID, typConnection, enmConsignBarcodeFormat) > 0 Then
                intSubConIndicator = True
            End If

            ' Dangerous-goods lines take the BREAKBULK freight type ID. When that parameter
            ' resolves to 0, they fall back to the consignment's own freight type.
            intFreightType = CInt(clsParamVar.GetNumericValue(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, "BREAKBULK", ManageParameters.ReturnTypes.ID, False))
            If intFreightType = 0 Then intFreightType = typConsignment.FreightTypeID

            ' intCnt walks the order lines, including deleted ones, while intLineNo counts only
            ' the lines written. The two diverge once a deleted line is skipped.
            For intCnt = 0 To typCustomerOrder.CustomerOrderLines.Count - 1
                If typCustomerOrder.CustomerOrderLines(intCnt)._IsDeleted = False Then
                    ' When every stored consignment line has been used, the array grows by one
                    ' slot, because ReDim to the old Length adds one element. A fresh line object
                    ' fills that slot.
                    If typConsignment.ConsignmentLines.Count = intLineNo Then
                        ReDim Preserve typConsignment.ConsignmentLines(typConsignment.ConsignmentLines.Length)
                        typConsignment.ConsignmentLines(intLineNo) = New cls_TMS_ConsignmentLine
                    End If
                    objConsignmentLine = typConsignment.ConsignmentLines(intLineNo)
                    With typCustomerOrder.CustomerOrderLines(intCnt)

                        ' The unit count depends on the order's physical status. In transit,
                        ' composing and checking use the ordered quantity. Ready for despatch uses
                        ' shipped plus back-ordered. Any other status uses the remainder still to
                        ' ship, e.g. ordered 10.5 and shipped 4 gives floor(6.5) = 6. If nothing
                        ' remains, e.g. ordered 5 and shipped 5, the full ordered quantity 5 is
                        ' used without flooring.
                        Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typCustomerOrder.OperationalStatusID, ManageParameters.ParamSearchReturnTypes.ID, False)
                            Case eCustOrdPhysicalStatus.InTransit, eCustOrdPhysicalStatus.Composing, eCustOrdPhysicalStatus.Checking
                                decItemQty = Math.Floor(.QtyOrdered)
                            Case eCustOrdPhysicalStatus.ReadyForDespatch
                                decItemQty = Math.Floor(.QtyShipped + .BackOrderQty)
                            Case Else
                                If .QtyOrdered - .QtyShipped > 0 Then
                                    decItemQty = Math.Floor(.QtyOrdered - .QtyShipped)
                                Else
                                    decItemQty = .QtyOrdered
                                End If
                        End Select
                        ' The base quantity uses the line's stored conversion when it is positive,
                        ' e.g. 6 items × 12 = 72. Otherwise the stock-on-hand conversion for the
                        ' line's UOM is looked up.
                        If ._ProductUOMConvQty > 0 Then
                            decBaseItemQty = Math.Floor(decItemQty * ._ProductUOMConvQty)
                        Else
                            decBaseItemQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, decItemQty, typConnection)
                        End If

                        If intUseShipUOM Then
                            ' The principal's shipping UOM for the product is preferred. If there
                            ' is none, or its ID is 0, the alternate UOM of the order line's own
                            ' unit is used.
                            objProdAltUOM = clsProdAltUOM.GetProdAltUOM_Shipping(typCustomerOrder.PrincipalID, .ProductID, typConnection)

                            If objProdAltUOM Is Nothing OrElse objProdAltUOM.ID = 0 Then
                                objProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)
                            End If
                            ' The item count is converted from the line's UOM into the chosen
                            ' alternate UOM. Its parameter record is then fetched so its NumField1
                            ' can be checked against the shipment UOM type.
                            decShippingUOMConvQty = clsUnitOfMeasure.GetUnitOfMeasureQty(.ProductUOMID, objProdAltUOM.ID, decItemQty, typConnection)
                            intObjParams = typConnection.prmParameters.getParamClass("UNIT_OF_MEASURE", objProdAltUOM.UOMID, False)

                            ' With a hidden shipping UOM of shipment type, the converted count is
                            ' rounded up to whole shipping units, e.g. 6 units into cartons of 4
                            ' is 1.5, which becomes 2. If the setting is also mandatory, that
                            ' count becomes the pallet spaces unless a later pallet calculation
                            ' replaces it.
                            If intHideShipUOM And intObjParams.NumField1 = intShipUOMType Then
                                decItemQty = Math.Ceiling(decShippingUOMConvQty)
                                If intMandateShipUOM Then
                                    decPalletSpaces = decItemQty
                                End If
                            Else
                                ' Otherwise the converted count is only used when it is whole. A
                                ' fractional result falls back to the line's own alternate UOM and
                                ' keeps the unconverted item count.
                                If decShippingUOMConvQty Mod 1 = 0 Then
                                    decItemQty = decShippingUOMConvQty
                                Else
                                    objProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)
                                End If
                            End If
                        Else
                            objProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)
                        End If
                        ' UnitQty always holds the base-unit quantity, whatever UOM the item count
                        ' ended up in.
                        decUnitQty = decBaseItemQty
                        objProduct = clsProduct.GetProduct(typConnection, .ProductID, False, True)
                        ' Pallet spaces are the base quantity divided by the product's pallet
                        ' conversion, rounded to 2 places, e.g. 72 / 48 = 1.5. A conversion of 0
                        ' gives 0 rather than dividing by zero.
                        If intCalcPalletSpaces And intPalletSpaceUOMID > 0 Then
                            objProdAltUOM_Shipping = clsProdAltUOM.GetProdAltUOM(typConnection, typCustomerOrder.PrincipalID, .ProductID, intPalletSpaceUOMID)

                            If objProdAltUOM_Shipping.ConversionQty > 0 Then
                                decPalletSpaces = gcmlFunction.RoundNumber(Convert.ToDouble(decUnitQty) / objProdAltUOM_Shipping.ConversionQty, 2)
                            Else
                                decPalletSpaces = 0
                            End If
                        End If

                        'pallet spaces are able to be calculated based off qty shipped instead of ordered with this parameter check
                        If intCalcPallSpacesQtyShip And intCalcPSQtyShipProdUOMID > 0 Then
                            ' Here the item count is divided by the base-UOM conversion instead,
                            ' e.g. 6 / 4 = 1.5. As in the block above, a zero conversion gives 0.
                            Dim prodAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, typCustomerOrder.PrincipalID, .ProductID, intCalcPSQtyShipProdUOMID)
                            If prodAltUOM.ConversionQty > 0 Then
                                decPalletSpaces = gcmlFunction.RoundNumber(Convert.ToDouble(decItemQty) / prodAltUOM.ConversionQty, 2)
                            Else
                                decPalletSpaces = 0
                            End If
                        End If

                        ' LineNumber follows the order line's position, not intLineNo, so a
                        ' deleted order line leaves a gap in the numbering.
                        objConsignmentLine.LineNumber = intCnt + 1
                        objConsignmentLine.Reference = objProduct.Code
                        objConsignmentLine.Description = objProduct.LongDescription
                        objConsignmentLine.ProductID = .ProductID
                        objConsignmentLine.ProdAltUOMID = objProdAltUOM.ID
                        objConsignmentLine.Items = decItemQty
                        objConsignmentLine.PalletSpaces = decPalletSpaces
                        objConsignmentLine.UnitQty = decUnitQty
                        objConsignmentLine.CommodityID = objProdAltUOM.CommodityID
                        ' Weight and cubic scale the alternate UOM's per-unit values by the item
                        ' count, rounded to 6 places. Length, width and height are the per-unit
                        ' values multiplied by 100.
                        objConsignmentLine.Weight = gcmlFunction.RoundNumber(objProdAltUOM.Weight * decItemQty, 6)
                        objConsignmentLine.Length = objProdAltUOM.Length * 100
                        objConsignmentLine.Width = objProdAltUOM.Width * 100
                        objConsignmentLine.Height = objProdAltUOM.Height * 100
                        objConsignmentLine.Cubic = gcmlFunction.RoundNumber(objProdAltUOM.Volume * decItemQty, 6)
                        objConsignmentLine.FreightTypeID = typConsignment.FreightTypeID
                        objConsignmentLine.CustomerOrderLineID = .ID

                        ' A product with a dangerous-goods class fills the DG quantity and pack
                        ' count with the item count, sets the DG flag, and overrides the freight
                        ' type with the one resolved earlier. Other products have these fields
                        ' zeroed and keep the consignment's freight type.
                        If objProduct.DGClassID > 0 Then
                            objConsignmentLine.DG_UOMID = objProdAltUOM.UOMID
                            objConsignmentLine.DGQty = decItemQty
                            objConsignmentLine.DGNumberOfPacks = decItemQty
                            objConsignmentLine.DGFreightFlag = DBConnector.YesNoType.Yes
                            objConsignmentLine.FreightTypeID = intFreightType
                        Else
                            objConsignmentLine.DG_UOMID = 0
                            objConsignmentLine.DGQty = 0
                            objConsignmentLine.DGNumberOfPacks = 0
                            objConsignmentLine.DGFreightFlag = YesNoType.No
                        End If
                        objConsignmentLine.DGClassID = objProduct.DGClassID
                        objConsignmentLine.DGSubClassID = objProduct.DGSubClassID
                        objConsignmentLine.DGUNIDNumber = objProduct.DGUNIDNumber
                        objConsignmentLine.DGShippingDesc = objProduct.DGShippingDesc
                        objConsignmentLine.DGPackGroupID = objProduct.DGPackGroupID

                        ' The shared view is narrowed to the stored item rows of this consignment
                        ' line. The running totals are reset per line, and so is decPalletSpaces,
                        ' which is reused as the item pallet-space total.
                        dvItemLines.RowFilter = "ConsignmentLineID = " & objConsignmentLine.ID
                        decTotalWght = 0
                        decTotalCubic = 0
                        decPalletSpaces = 0
                        If blnItemLinesExist Then
                            ' One item line is written per unit, 0 to items − 1. An item count of
                            ' 0 writes none. intItemNo keeps counting across all lines, so item
                            ' numbers are unique within the consignment.
                            For intItemCnt = 0 To CInt(decItemQty - 1)
                                intItemNo = intItemNo + 1
                                ' Stored item rows are reused in row order. Once they run out, new
                                ' item lines are created.
                                If dvItemLines.Count <= intItemCnt Then
                                    objConsignmentItemLine = New cls_TMS_CNItemLine
                                Else
                                    objConsignmentItemLine = clsCNItemLine.Populate_TMS_CNItemLine(dvItemLines, typConnection, intItemCnt)
                                End If

                                objConsignmentItemLine.ItemNo = intItemNo
                                objConsignmentItemLine.Items = 1
                                objConsignmentItemLine.CustomerOrderLineID = .ID

                                ' Every item but the last gets an even rounded share. The last one
                                ' takes the remainder, so the items always add up exactly to the
                                ' line total. Example: weight 10 over 3 items gives 3.333333,
                                ' 3.333333 and 3.333334.
                                If intItemCnt < decItemQty - 1 Then
                                    objConsignmentItemLine.Weight = gcmlFunction.RoundNumber(objConsignmentLine.Weight / decItemQty, 6)
                                    objConsignmentItemLine.DGWeightValue = 0
                                    objConsignmentItemLine.Cubic = gcmlFunction.RoundNumber(objConsignmentLine.Cubic / decItemQty, 6)
                                    objConsignmentItemLine.PalletSpaces = gcmlFunction.RoundNumber(objConsignmentLine.PalletSpaces / decItemQty, 2)

                                    decTotalWght = decTotalWght + objConsignmentItemLine.Weight
                                    decTotalCubic = decTotalCubic + objConsignmentItemLine.Cubic
                                    decPalletSpaces = decPalletSpaces + objConsignmentItemLine.PalletSpaces
                                Else
                                    objConsignmentItemLine.Weight = objConsignmentLine.Weight - decTotalWght
                                    objConsignmentItemLine.Cubic = objConsignmentLine.Cubic - decTotalCubic
                                    objConsignmentItemLine.PalletSpaces = objConsignmentLine.PalletSpaces - decPalletSpaces
                                    objConsignmentItemLine.DGWeightValue = 0
                                End If

                                ' The subcontractor customer identifier is looked up from the
                                ' order's charge account and set on the consignment before each
                                ' subcontractor barcode is generated. Without a subcontractor
                                ' label form, the merge-format barcode is used instead.
                                If intSubConIndicator Then
                                    typConsignment._SubContractor._CustomerIdentifier = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_CHARGE_ACCOUNTS", ManageParameters.ReturnTypes.ID, typCustomerOrder.SubcontractorChargeAccountID, ManageParameters.ReturnTypes.Description, False)
                                    objConsignmentItemLine.Barcode = clsConsignmentBarcode.GenerateBarcode(typConsignment, objConsignmentItemLine, intItemNo, typConnection, enmConsignBarcodeFormat, objConsignmentItemLine.ArticleNumber, objConsignmentItemLine.Barcode2D)
                                Else
                                    objConsignmentItemLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typConsignment, intItemNo, objConsignmentItemLine.CustomerOrderLineID, typConnection)
                                End If
                                ' Only newly created item lines (ID 0) get a tracking location.
                                ' They copy it from the line's first item line when that one has a
                                ' location. Otherwise they start at the pickup depot with the
                                ' warehouse-depot location type.
                                If objConsignmentItemLine.ID = 0 Then
                                    If objConsignmentLine.CNItemLines.Count > 0 AndAlso objConsignmentLine.CNItemLines(0)._TrackingLocationID <> 0 Then
                                        objConsignmentItemLine._TrackingLocationID = objConsignmentLine.CNItemLines(0)._TrackingLocationID
                                        objConsignmentItemLine._TrackingLocationTypeID = objConsignmentLine.CNItemLines(0)._TrackingLocationTypeID
                                    Else
                                        objConsignmentItemLine._TrackingLocationID = typConsignment.PickupDepotID
                                        objConsignmentItemLine._TrackingLocationTypeID = typConnection.prmParameters.GetParamID("TRACKING_LOCATION", ManageParameters.SearchParam_Types.Description, e_LocationReferenceType.Warehouse_Depot, ManageParameters.SearchParam_SortByTypes.ID)
                                    End If
                                End If

                                objConsignmentLine.CNItemLines.Add(objConsignmentItemLine)
                            Next intItemCnt

                            ' After the loop, intItemCnt equals the number of items written.
                            ' Stored rows beyond that count are loaded, listed for deletion, and
                            ' still attached to the line.
                            If dvItemLines.Count >= intItemCnt Then
                                For intItemCnt = intItemCnt To dvItemLines.Count - 1
                                    objConsignmentItemLine = clsCNItemLine.Populate_TMS_CNItemLine(dvItemLines, typConnection, intItemCnt)
                                    typConsignment.DeletedItemLines.Add(objConsignmentItemLine.ID)
                                    objConsignmentLine.CNItemLines.Add(objConsignmentItemLine)
                                Next intItemCnt
                            End If
                        End If
                        ' intLineNo only advances for written lines, so it ends as the count of
                        ' consignment lines kept.
                        intLineNo += 1
                    End With
                End If
            Next intCnt

            ' Stored lines past the last one written are removed. Their IDs go to DeletedLines,
            ' which grows one slot at a time, and their item row IDs go to DeletedItemLines. The
            ' array is then trimmed to intLineNo elements; with 0 written, ReDim to −1 leaves it
            ' empty.
            If typConsignment.ConsignmentLines.Length >= intLineNo Then
                For intCnt = intLineNo To typConsignment.ConsignmentLines.Count - 1
                    ReDim Preserve typConsignment.DeletedLines(typConsignment.DeletedLines.Length)
                    typConsignment.DeletedLines(typConsignment.DeletedLines.Length - 1) = typConsignment.ConsignmentLines(intCnt).ID

                    dvItemLines.RowFilter = "ConsignmentLineID = " & typConsignment.ConsignmentLines(intCnt).ID

                    For intItemCnt = 0 To dvItemLines.Count - 1
                        typConsignment.DeletedItemLines.Add(dvItemLines(intItemCnt)("ID"))
                    Next intItemCnt
                Next intCnt
                ReDim Preserve typConsignment.ConsignmentLines(intLineNo - 1)
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds the consignment lines from the order's shipment detail rows instead of product lines,
    ''' with the same reuse, item splitting and deletion bookkeeping as PopulateConsignmentLines.
    ''' Returns True on success; on an exception the handler runs and False is returned.
    ''' </summary>
    Private Shared Function PopulateConsignmentLinesFromShipmentDetails(typConsignment As cls_TMS_Consignment, typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars, typCustOrderDefs As clsDefaultValueVar) As Boolean
        Try
            Dim intCnt As Integer
            Dim intItemCnt As Integer
            Dim objConsignmentLine As cls_TMS_ConsignmentLine = Nothing
            Dim objConsignmentItemLine As cls_TMS_CNItemLine = Nothing
            Dim dvItemLines As DataView
            Dim blnItemLinesExist As Boolean
            Dim decTotalWght As Decimal
            Dim decTotalCubic As Decimal
            Dim intItemNo As Integer = 0
            Dim intLineNo As Integer = 0
            Dim decItemQty As Decimal
            Dim decUnitQty As Decimal
            Dim intSubConIndicator As Boolean = False
            Dim objProduct As New clsProduct
            Dim enmConsignBarcodeFormat As clsConsignmentBarcode.enumConsignmentBarcodeFormat = clsConsignmentBarcode.enumConsignmentBarcodeFormat.undefined
            Dim decPalletSpaces As Decimal

            ' Stored lines and item rows are loaded so that existing records are reused by
            ' position and any surplus can be marked for deletion below.
            typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, typConnection)

            dvItemLines = clsCNItemLine.GetConsignmentItems(typConsignment.ID, typConnection)
            blnItemLinesExist = (dvItemLines.Count > 0)

            If clsConsignment.GetConsignmentSubcontractorConsignmentLabelPrintFormID(typConsignment.ID, typConnection, enmConsignBarcodeFormat) > 0 Then
                intSubConIndicator = True
            End If

            For intCnt = 0 To typCustomerOrder.CustomerOrderShipmentDetails.Count - 1
                If typCustomerOrder.CustomerOrderShipmentDetails(intCnt)._IsDeleted = False Then
                    If typConsignment.ConsignmentLines.Count = intLineNo Then
                        ReDim Preserve typConsignment.ConsignmentLines(typConsignment.ConsignmentLines.Length)
                        typConsignment.ConsignmentLines(intLineNo) = New cls_TMS_ConsignmentLine
                    End If
                    objConsignmentLine = typConsignment.ConsignmentLines(intLineNo)
                    With typCustomerOrder.CustomerOrderShipmentDetails(intCnt)

                        ' The item count is the detail's Qty as given, with no flooring and no UOM
                        ' conversion.
                        decItemQty = .Qty

                        objConsignmentLine.LineNumber = intCnt + 1
                        ' Reference, description and commodity all come from the PACKAGE_TYPE
                        ' parameter for the detail's package type: its code, description and
                        ' NumField1 respectively. Val turns the NumField1 text into a number.
                        objConsignmentLine.Reference = clsParamVar.GetValue(typConnection, "PACKAGE_TYPE", ManageParameters.ReturnTypes.ID, .PackageTypeID, ManageParameters.ReturnTypes.Code, False)
                        objConsignmentLine.Description = clsParamVar.GetValue(typConnection, "PACKAGE_TYPE", ManageParameters.ReturnTypes.ID, .PackageTypeID, ManageParameters.ReturnTypes.Description, False)
                        ' These lines carry no product or alternate UOM, so both IDs are 0 and no
                        ' dangerous-goods data is set.
                        objConsignmentLine.ProductID = 0
                        objConsignmentLine.ProdAltUOMID = 0
                        objConsignmentLine.Items = decItemQty
                        objConsignmentLine.PalletSpaces = decPalletSpaces
                        objConsignmentLine.UnitQty = decUnitQty
                        objConsignmentLine.CommodityID = Val(clsParamVar.GetValue(typConnection, "PACKAGE_TYPE", ManageParameters.ReturnTypes.ID, .PackageTypeID, ManageParameters.ReturnTypes.NumField1, False))
                        ' Weight is the detail's total weight as given, while cubic is the
                        ' per-unit volume multiplied by Qty. Dimensions are copied without
                        ' scaling.
                        objConsignmentLine.Weight = .TotalWeight
                        objConsignmentLine.Length = .Length
                        objConsignmentLine.Width = .Width
                        objConsignmentLine.Height = .Height
                        objConsignmentLine.Cubic = gcmlFunction.RoundNumber(.Volume * decItemQty, 6)
                        objConsignmentLine.FreightTypeID = typConsignment.FreightTypeID
                        objConsignmentLine.CustomerOrderLineID = 0
                        objConsignmentLine.PackageTypeID = .PackageTypeID

                        ' The view is narrowed to this line's stored item rows. The totals reset
                        ' here are used for the remainder split in the item loop below.
                        dvItemLines.RowFilter = "ConsignmentLineID = " & objConsignmentLine.ID
                        decTotalWght = 0
                        decTotalCubic = 0
                        decPalletSpaces = 0
                        If blnItemLinesExist Then
                            ' One item line per unit, reusing stored rows in order. Item numbers
                            ' continue across all lines of the consignment.
                            For intItemCnt = 0 To CInt(decItemQty - 1)
                                intItemNo = intItemNo + 1
                                If dvItemLines.Count <= intItemCnt Then
                                    objConsignmentItemLine = New cls_TMS_CNItemLine
                                Else
                                    objConsignmentItemLine = clsCNItemLine.Populate_TMS_CNItemLine(dvItemLines, typConnection, intItemCnt)
                                End If

                                objConsignmentItemLine.ItemNo = intItemNo
                                objConsignmentItemLine.Items = 1
                                ' Item lines take the shipment detail's ID as their
                                ' CustomerOrderLineID, while the consignment line itself holds 0.
                                objConsignmentItemLine.CustomerOrderLineID = .ID

                                If intItemCnt < decItemQty - 1 Then
                                    objConsignmentItemLine.Weight = gcmlFunction.RoundNumber(objConsignmentLine.Weight / decItemQty, 6)
                                    objConsignmentItemLine.DGWeightValue = 0
                                    objConsignmentItemLine.Cubic = gcmlFunction.RoundNumber(objConsignmentLine.Cubic / decItemQty, 6)
                                    'When pallet spaces are populated from the shipment details line they are not populated on each item line
                                    objConsignmentItemLine.PalletSpaces = 0.00

                                    decTotalWght = decTotalWght + objConsignmentItemLine.Weight
                                    decTotalCubic = decTotalCubic + objConsignmentItemLine.Cubic
                                    decPalletSpaces = decPalletSpaces + objConsignmentItemLine.PalletSpaces
                                Else
                                    ' The last item takes whatever is left of the line's weight
                                    ' and cubic, so the items add up exactly to the line totals.
                                    objConsignmentItemLine.Weight = objConsignmentLine.Weight - decTotalWght
                                    objConsignmentItemLine.Cubic = objConsignmentLine.Cubic - decTotalCubic
                                    objConsignmentItemLine.PalletSpaces = objConsignmentLine.PalletSpaces - decPalletSpaces
                                    objConsignmentItemLine.DGWeightValue = 0
                                End If

                                ' As in the product-based builder, a subcontractor label form
                                ' selects the subcontractor barcode format; otherwise the
                                ' merge-format barcode is used.
                                If intSubConIndicator Then
                                    typConsignment._SubContractor._CustomerIdentifier = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_CHARGE_ACCOUNTS", ManageParameters.ReturnTypes.ID, typCustomerOrder.SubcontractorChargeAccountID, ManageParameters.ReturnTypes.Description, False)
                                    objConsignmentItemLine.Barcode = clsConsignmentBarcode.GenerateBarcode(typConsignment, objConsignmentItemLine, intItemNo, typConnection, enmConsignBarcodeFormat, objConsignmentItemLine.ArticleNumber, objConsignmentItemLine.Barcode2D)
                                Else
                                    objConsignmentItemLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typConsignment, intItemNo, objConsignmentItemLine.CustomerOrderLineID, typConnection)
                                End If

                                ' New item lines inherit the tracking location of the line's first
                                ' item line when it has one. Otherwise they start at the
                                ' consignment's pickup depot.
                                If objConsignmentItemLine.ID = 0 Then
                                    If objConsignmentLine.CNItemLines.Count > 0 AndAlso objConsignmentLine.CNItemLines(0)._TrackingLocationID <> 0 Then
                                        objConsignmentItemLine._TrackingLocationID = objConsignmentLine.CNItemLines(0)._TrackingLocationID
                                        objConsignmentItemLine._TrackingLocationTypeID = objConsignmentLine.CNItemLines(0)._TrackingLocationTypeID
                                    Else
                                        objConsignmentItemLine._TrackingLocationID = typConsignment.PickupDepotID
                                        objConsignmentItemLine._TrackingLocationTypeID = typConnection.prmParameters.GetParamID("TRACKING_LOCATION", ManageParameters.SearchParam_Types.Description, e_LocationReferenceType.Warehouse_Depot, ManageParameters.SearchParam_SortByTypes.ID)
                                    End If
                                End If

                                objConsignmentLine.CNItemLines.Add(objConsignmentItemLine)
                            Next intItemCnt

                            ' Stored item rows beyond the number of units written are marked for
                            ' deletion but stay attached to the line.
                            If dvItemLines.Count >= intItemCnt Then
                                For intItemCnt = intItemCnt To dvItemLines.Count - 1
                                    objConsignmentItemLine = clsCNItemLine.Populate_TMS_CNItemLine(dvItemLines, typConnection, intItemCnt)
                                    typConsignment.DeletedItemLines.Add(objConsignmentItemLine.ID)
                                    objConsignmentLine.CNItemLines.Add(objConsignmentItemLine)
                                Next intItemCnt
                            End If
                        End If
                        intLineNo += 1
                    End With
                End If
            Next intCnt

            ' Surplus stored lines and their item rows are listed for deletion, and the line array
            ' is trimmed to the lines written.
            If typConsignment.ConsignmentLines.Length >= intLineNo Then
                For intCnt = intLineNo To typConsignment.ConsignmentLines.Count - 1
                    ReDim Preserve typConsignment.DeletedLines(typConsignment.DeletedLines.Length)
                    typConsignment.DeletedLines(typConsignment.DeletedLines.Length - 1) = typConsignment.ConsignmentLines(intCnt).ID

                    dvItemLines.RowFilter = "ConsignmentLineID = " & typConsignment.ConsignmentLines(intCnt).ID

                    For intItemCnt = 0 To dvItemLines.Count - 1
                        typConsignment.DeletedItemLines.Add(dvItemLines(intItemCnt)("ID"))
                    Next intItemCnt
                Next intCnt
                ReDim Preserve typConsignment.ConsignmentLines(intLineNo - 1)
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the number of the inserted back order. It returns an empty string when
    ''' PopulateBackOrder gives Nothing or an exception reaches the handler.
    ''' </summary>
    Shared Function CreateBackOrder(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars) As String
        Dim strNewBackOrderNo As String = ""

        Try
            ' PopulateBackOrder returns Nothing only when it hit an error, so nothing is inserted
            ' in that case.
            Dim typNewCustomerOrder As cls_CustomerOrder = PopulateBackOrder(typCustomerOrder, typConnection)
            If typNewCustomerOrder IsNot Nothing Then
                strNewBackOrderNo = InsertCustomerOrder(typNewCustomerOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection, True)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return strNewBackOrderNo
    End Function

    ''' <summary>
    ''' Copies the order into a new back order that holds only the lines with a back order quantity.
    ''' On an error the handler runs, and Nothing is returned.
    ''' </summary>
    Private Shared Function PopulateBackOrder(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars) As cls_CustomerOrder
        ' The new instance is replaced by the clone below. It is only returned unchanged if no
        ' exception occurs before the clone; on an exception Nothing is returned instead.
        Dim objCustOrder As New cls_CustomerOrder
        Try
            Dim dblBackOrderNo As Double
            Dim strBackOrderNo As String = ""
            Dim intCnt As Integer
            Dim intNewCnt As Integer
            Dim objCustOrderLine As cls_CustomerOrderLine
            Dim objCustomerOrderLine As cls_CustomerOrderLine
            Dim objProdAltUOM As cls_ProdAltUOM
            Dim objNewCustomerOrderLines As New List(Of cls_CustomerOrderLine)
            Dim intBackOrderStatusID As Long
            Dim intBackOrderFinStatusID As Long

            ' The back order starts in the In Transit physical and financial statuses. Their
            ' parameter IDs are resolved before anything is copied.
            intBackOrderStatusID = typConnection.prmParameters.GetParamID("CUSTOMER_ORDER_PHYSICAL_STATUS", ManageParameters.SearchParam_Types.Description, eCustOrdPhysicalStatus.InTransit, ManageParameters.SearchParam_SortByTypes.ID)
            intBackOrderFinStatusID = typConnection.prmParameters.GetParamID("CUSTOMER_ORDER_FINANCIAL_STATUS", ManageParameters.SearchParam_Types.Description, eCustOrdFinancialStatus.InTransit, ManageParameters.SearchParam_SortByTypes.ID)

            ' Every later change is made to the clone, so the source order's header and lines are
            ' left as they were.
            objCustOrder = typCustomerOrder.Clone(typConnection)

            ' The back order number is the current one plus one, padded to two digits, e.g. "03"
            ' becomes 4 and then "04". Values of 100 and above keep all their digits.
            dblBackOrderNo = Val(objCustOrder.BackOrderNo) + 1
            strBackOrderNo = dblBackOrderNo.ToString("00")

            'Add Backorder
            objCustOrder.CreateBackOrder = False
            ' CreateBackOrder on the clone is cleared just above, and the print flags are reset
            ' below, so the copy starts as a fresh, unprinted order with no delivery required.
            objCustOrder.BackOrderNo = strBackOrderNo

            objCustOrder.OperationalStatusID = intBackOrderStatusID
            objCustOrder.FinancialStatusID = intBackOrderFinStatusID
            objCustOrder.OrderPrinted = 0
            objCustOrder.DespatchDockedPrinted = 0

            objCustOrder.LastUpdated = Now
            objCustOrder.DeliveryRequired = DBConnector.YesNoType.No
            ' The split flag is read from the source order's consignment, and only when the clone
            ' is linked to one.
            If objCustOrder.ConsignmentID > 0 Then
                objCustOrder._OrigConsignmentIsSplit = clsConsignment.IsConsignmentSplit(typCustomerOrder.ConsignmentID, typConnection)
            End If

            ' Package lines are not carried over to the back order.
            objCustOrder.PackageLines.Clear()

            For intCnt = 0 To objCustOrder.CustomerOrderLines.Count - 1
                objCustOrderLine = objCustOrder.CustomerOrderLines(intCnt)

                ' Only lines with a positive back order quantity are copied. They are renumbered
                ' consecutively from 1, so the numbers close up over lines that are skipped.
                If objCustOrderLine.BackOrderQty > 0 Then
                    intNewCnt = objNewCustomerOrderLines.Count
                    objCustomerOrderLine = New cls_CustomerOrderLine

                    objCustomerOrderLine.LineNumber = intNewCnt + 1
                    objCustomerOrderLine.LineTypeID = objCustOrderLine.LineTypeID
                    objCustomerOrderLine.ProductID = objCustOrderLine.ProductID
                    objCustomerOrderLine.ProductUOMID = objCustOrderLine.ProductUOMID
                    ' The ordered and charged quantities both become the back order quantity.
                    ' Prices, tax, discount and line total are copied unchanged, not recalculated
                    ' for the smaller quantity.
                    objCustomerOrderLine.QtyOrdered = objCustOrderLine.BackOrderQty
                    objCustomerOrderLine.LineCompleted = 0
                    objCustomerOrderLine.ChargeQuantity = objCustOrderLine.BackOrderQty
                    objCustomerOrderLine.ChargingMethodID = objCustOrderLine.ChargingMethodID
                    objCustomerOrderLine.ChargeRate = objCustOrderLine.ChargeRate
                    objCustomerOrderLine.FixedChargeAmount = objCustOrderLine.FixedChargeAmount
                    ' The charging UOM is the unit behind the line's alternate UOM.
                    objProdAltUOM = clsProdAltUOM.GetProdAltUOM(objCustOrderLine.ProductUOMID, typConnection)
                    objCustomerOrderLine.ChargingUOMID = objProdAltUOM.UOMID
                    objCustomerOrderLine.UnitCost = objCustOrderLine.UnitCost
                    objCustomerOrderLine.TaxID = objCustOrderLine.TaxID
                    objCustomerOrderLine.TaxRate = objCustOrderLine.TaxRate
                    objCustomerOrderLine.Discount = objCustOrderLine.Discount
                    objCustomerOrderLine.Tax = objCustOrderLine.Tax
                    objCustomerOrderLine.LineTotal = objCustOrderLine.LineTotal
                    objCustomerOrderLine.Comment = objCustOrderLine.Comment
                    ' The stock-on-hand quantity is recalculated from the back order quantity in
                    ' the line's UOM.
                    objCustomerOrderLine.SOHQuantity = clsUnitOfMeasure.GetStockOnHandUOMQty(objCustOrderLine.ProductUOMID, objCustOrderLine.BackOrderQty, typConnection)
                    objCustomerOrderLine.DiscPercentage = objCustOrderLine.DiscPercentage
                    objCustomerOrderLine.DiscountAmount = objCustOrderLine.DiscountAmount
                    ' A line that already came from a back order keeps pointing at the first
                    ' original line. Any chain of back orders therefore leads back to one source
                    ' line.
                    If objCustOrderLine.OrigCustomerOrderLineID > 0 Then
                        objCustomerOrderLine.OrigCustomerOrderLineID = objCustOrderLine.OrigCustomerOrderLineID
                    Else
                        objCustomerOrderLine.OrigCustomerOrderLineID = objCustOrderLine.ID
                    End If

                    objNewCustomerOrderLines.Add(objCustomerOrderLine)
                End If

            Next intCnt

            ' The copied lines replace the cloned ones. If no line had a back order quantity, the
            ' back order has no lines.
            objCustOrder.CustomerOrderLines = objNewCustomerOrderLines
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            ' Returning Nothing on an error tells CreateBackOrder to skip the insert.
            objCustOrder = Nothing
        End Try

        Return objCustOrder
    End Function
End Class
