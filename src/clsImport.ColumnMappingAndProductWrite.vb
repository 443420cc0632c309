Imports DBStructure.Helper_Functions
Imports DTS
Imports ICS_Security.clsSecurity

Partial Public Class clsImport

#Region "Column Mapping Functions"

    ''' <summary>
    ''' Maps a pricing table kind to an import column kind. Any kind not listed returns Unknown.
    ''' </summary>
    Public Function MapPricingTableToImportColumnType(eTableType As Pricing.enumPricingTableType) As enumImportTemplateColumnType
        'Purpose: Convert the pricing excel table type to one of our import column types

        MapPricingTableToImportColumnType = enumImportTemplateColumnType.Unknown 'Default

        Try

            'Match design:
            '     Pricing.enumPricingTableType.Charge_Zone        ==> enumImportTemplateColumnType.ChargeZoneCode

            Select Case eTableType
                Case Pricing.enumPricingTableType.Storage_Location_Type : Return enumImportTemplateColumnType.ProdStorageLocationType
                Case Pricing.enumPricingTableType.Pricing_Calc_Method : Return enumImportTemplateColumnType.PricingCalcMethod
                Case Pricing.enumPricingTableType.Carrier : Return enumImportTemplateColumnType.CarrierCode
                Case Pricing.enumPricingTableType.Pricing_Item : Return enumImportTemplateColumnType.PricingItemCode
                Case Pricing.enumPricingTableType.CHARGETYPE : Return enumImportTemplateColumnType.ChargeTypeCode
                Case Pricing.enumPricingTableType.CHARGE_ZONE : Return enumImportTemplateColumnType.ChargeZoneCode
                Case Pricing.enumPricingTableType.CREDITOR : Return enumImportTemplateColumnType.CreditorCode
                Case Pricing.enumPricingTableType.CUSTOMER_GROUP : Return enumImportTemplateColumnType.CustomerGroupCode
                Case Pricing.enumPricingTableType.Debtor : Return enumImportTemplateColumnType.DebtorCode
                Case Pricing.enumPricingTableType.Driver : Return enumImportTemplateColumnType.DriverCode
                Case Pricing.enumPricingTableType.Flat_Or_Cumulative : Return enumImportTemplateColumnType.FlatOrCumulative
                Case Pricing.enumPricingTableType.FreightType : Return enumImportTemplateColumnType.FreightTypeCode
                Case Pricing.enumPricingTableType.FromDepot : Return enumImportTemplateColumnType.DepotFromCode
                Case Pricing.enumPricingTableType.FromDeliveryZone : Return enumImportTemplateColumnType.FromDeliveryZoneCode
                Case Pricing.enumPricingTableType.Product : Return enumImportTemplateColumnType.ProductCode
                Case Pricing.enumPricingTableType.LoadType : Return enumImportTemplateColumnType.LoadTypeCode
                Case Pricing.enumPricingTableType.PACKAGETYPE : Return enumImportTemplateColumnType.PackageTypeCode
                Case Pricing.enumPricingTableType.PRINCIPAL : Return enumImportTemplateColumnType.PrincipalCode
                Case Pricing.enumPricingTableType.Commodity_Code : Return enumImportTemplateColumnType.CommodityCode
                Case Pricing.enumPricingTableType.PRODUCT_GROUP : Return enumImportTemplateColumnType.ProductGroupCode
                Case Pricing.enumPricingTableType.PRODUCT_TYPE : Return enumImportTemplateColumnType.ProductTypeCode
                Case Pricing.enumPricingTableType.ProductStyle : Return enumImportTemplateColumnType.ProductStyleCode
                Case Pricing.enumPricingTableType.Sender_Receiver : Return enumImportTemplateColumnType.SenderReceiver
                Case Pricing.enumPricingTableType.ToPUDArea : Return enumImportTemplateColumnType.ToPUDAreaCode
                Case Pricing.enumPricingTableType.Ratecard_Return_Reciprocal : Return enumImportTemplateColumnType.Ratecard_Return_Reciprocal
                Case Pricing.enumPricingTableType.Route : Return enumImportTemplateColumnType.RouteCode
                ' Receiver and Sender_Receiver both map to SenderReceiver, so this mapping cannot
                ' be reversed one-to-one.
                Case Pricing.enumPricingTableType.Receiver : Return enumImportTemplateColumnType.SenderReceiver
                Case Pricing.enumPricingTableType.FromPUDArea : Return enumImportTemplateColumnType.FromPUDAreaCode
                Case Pricing.enumPricingTableType.Service : Return enumImportTemplateColumnType.ServiceCode
                Case Pricing.enumPricingTableType.SUBCONTRACTORZONE : Return enumImportTemplateColumnType.SubcontractorZoneCode
                Case Pricing.enumPricingTableType.Sub_Contractor_Charge_Account : Return enumImportTemplateColumnType.SubcontractorChargeAccount
                Case Pricing.enumPricingTableType.ToDepot : Return enumImportTemplateColumnType.DepotToCode
                Case Pricing.enumPricingTableType.TotalCubic : Return enumImportTemplateColumnType.TotalCubicRange
                Case Pricing.enumPricingTableType.TotalItem : Return enumImportTemplateColumnType.TotalItemRange
                Case Pricing.enumPricingTableType.ToDeliveryZone : Return enumImportTemplateColumnType.ToDeliveryZoneCode
                Case Pricing.enumPricingTableType.Sub_Contractor_Code : Return enumImportTemplateColumnType.SubcontractorCode
                Case Pricing.enumPricingTableType.TransportMode : Return enumImportTemplateColumnType.TransportModeCode
                Case Pricing.enumPricingTableType.UnitOfMeasure : Return enumImportTemplateColumnType.UnitOfMeasureCode
                Case Pricing.enumPricingTableType.ValueAddingType : Return enumImportTemplateColumnType.ValueAddingType
                Case Pricing.enumPricingTableType.VehicleType : Return enumImportTemplateColumnType.VehicleTypeCode
                Case Pricing.enumPricingTableType.WAREHOUSE : Return enumImportTemplateColumnType.WarehouseCode

            End Select

        Catch ex As Exception
            ' After the error is reported, the result stays Unknown.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region


#Region "Get Unique Param Code"

    ''' <summary>
    ''' Returns sTryThisCode unchanged when no parameter of sParamName already uses it. Otherwise it
    ''' appends an increasing number until the lookup finds no match.
    ''' </summary>
    Public Function GetUniqueParamCode(sParamName As String, sTryThisCode As String) As String
        'Purpose: Check if code is unique. If not, then add a suffix to make it unique. e.g. CreditorX002

        GetUniqueParamCode = sTryThisCode

        Try

            'Try code
            Dim iTry As Integer = 0
            ' Val turns an empty or non-numeric lookup result into 0, which ends the loop. A
            ' candidate counts as taken only while the lookup yields a positive number.
            Do While Val(clsParamVar.GetValue(_typConnection, sParamName, ManageParameters.ReturnTypes.Code, GetUniqueParamCode).ToString) > 0
                iTry = iTry + 1
                ' The suffix is always added to the original code, not the last candidate, and has
                ' no padding. If "CreditorX" and "CreditorX1" exist, the result is "CreditorX2".
                GetUniqueParamCode = sTryThisCode & iTry.ToString
            Loop

        Catch ex As Exception
            ' After an error the function returns the candidate reached so far, without finishing
            ' the check.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Get Unique Param Desc"

    ''' <summary>
    ''' Works like GetUniqueParamCode, but looks up the description and puts a space before the
    ''' number.
    ''' </summary>
    Public Function GetUniqueParamDesc(sParamName As String, sTryThisDesc As String) As String
        'Purpose: Check if desc is unique. If not, then add a suffix to make it unique. e.g. CreditorX 002

        GetUniqueParamDesc = sTryThisDesc

        Try

            'Try description
            Dim iTry As Integer = 0
            ' Each pass does one lookup of the current candidate. The loop stops only when the
            ' lookup value converts by Val to zero or less.
            Do While Val(clsParamVar.GetValue(_typConnection, sParamName, ManageParameters.ReturnTypes.Description, GetUniqueParamDesc).ToString) > 0
                iTry = iTry + 1
                ' A space goes before the counter. If "CreditorX" and "CreditorX 1" are both
                ' found, the result is "CreditorX 2".
                GetUniqueParamDesc = sTryThisDesc & " " & iTry.ToString
            Loop

        Catch ex As Exception
            ' After an error the function returns the description candidate reached so far.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Write Product Data From Table To Class"


    ''' <summary>
    ''' Writes product class from imported table data, can suppress warning message if wrong template is warning or not imported
    ''' </summary>
    Private Function WriteProductDataToClass(bSuppressWarningMessage As Boolean) As Boolean

        ' This stays False on a failed template check or any exception. It becomes True only after
        ' ImportedClass is assigned.
        WriteProductDataToClass = False

        Try

            ' Both default sets are created once, before the loop, and reused for every row.
            Dim defSerialProducts As New clsDefaultValueVar(_typConnection, "PRODUCT")
            Dim defInvoiceProducts As New clsDefaultValueVar(_typConnection, "MANUAL_INVOICE")

            Dim tmpProductList As New List(Of cls_Product)
            'This list is used instead of the global variable ImportProductList
            'This is because in a test import we would not want to clear the real ImportProductList, which is the whole point of a test import

            Dim dvSortedImportedData As New DataView(_dtImportedData, "", GetSortOrderString, DataViewRowState.CurrentRows)

            'get current server date to set as inventory period
            Dim dtCurrentDate As Date = clsCommonFunctions.GetServerDate(_typConnection)

            'Init progress bar
            ProgressReset(dvSortedImportedData.Count)

            ' The template is checked after the progress bar is reset. A failed check returns
            ' False and builds no products.
            If CheckTemplateWithMessage(bSuppressWarningMessage) = False Then Exit Function

            ' Rows are visited in GetSortOrderString order. Rows with any error description are
            ' skipped: they add no product and do not move the progress bar.
            For Each drv As DataRowView In dvSortedImportedData

                'Validation done already. Now store the value for each column ...
                'Skip import line ? (Is there any invalid data which means we should not import this row ?)
                If drv(_sErrDescColumnName).ToString = "" Then

                    'First define entire class...
                    Dim clsProduct As New cls_Product()

                    '...Then overwrite the values with whatever data was ticked for import.
                    With clsProduct
                        ' ID and Code (set below) both come from the ProductCode column.
                        SetValueToDatabaseField(.ID, drv.Row, enumImportTemplateColumnType.ProductCode)

                        'If Principal col not present, then set it to -1
                        SetValueToDatabaseField(.PrincipalID, drv.Row, enumImportTemplateColumnType.PrincipalCode) ' PrincipalCode
                        ' For the IMS_Product destination the principal is always -1, whatever the
                        ' sheet's principal column holds.
                        If _eThisImportDestination = enumImportGenDestinationType.IMS_Product Then .PrincipalID = -1

                        SetValueToDatabaseField(.ProductGroupID, drv.Row, enumImportTemplateColumnType.ProductGroupCode) ' ProductGroupCode
                        SetValueToDatabaseField(.ProductTypeID, drv.Row, enumImportTemplateColumnType.ProductTypeCode) ' ProductTypeCode
                        SetValueToDatabaseField(.ProductStyleID, drv.Row, enumImportTemplateColumnType.ProductStyleCode) ' ProductStyleCode

                        SetValueToDatabaseField(.TraceabilityID, drv.Row, enumImportTemplateColumnType.ProdTraceability) ' ProdTraceability (Y/N)
                        SetValueToDatabaseField(.SOH_UOMID, drv.Row, enumImportTemplateColumnType.UnitOfMeasureCode) ' ProductUOMBaseCode
                        SetValueToDatabaseField(.Purchase_UOMID, drv.Row, enumImportTemplateColumnType.ProductUOMPurchase) ' ProductUOMPurchase (Single or Multiple)
                        SetValueToDatabaseField(.Storage_UOMID, drv.Row, enumImportTemplateColumnType.ProductUOMStorage) ' ProductUOMStorage (Single or Multiple)
                        SetValueToDatabaseField(.Sales_UOMID, drv.Row, enumImportTemplateColumnType.ProductUOMSales) ' ProductUOMSales (Single or Multiple)
                        SetValueToDatabaseField(.Shipping_UOMID, drv.Row, enumImportTemplateColumnType.ProductUOMShipping) ' ProductUOMShipping (Single or Multiple)
                        SetValueToDatabaseField(.TaxRateID, drv.Row, enumImportTemplateColumnType.ProdTaxCode) ' ProdTaxCode
                        SetValueToDatabaseField(.PackSize, drv.Row, enumImportTemplateColumnType.ProdPackSize) ' ProdPackSize
                        SetValueToDatabaseField(.CostPrice, drv.Row, enumImportTemplateColumnType.ProdCostPrice) ' ProdCostPrice

                        SetValueToDatabaseField(.FreeStorageDays, drv.Row, enumImportTemplateColumnType.ProdStorageFreeDays) ' ProdStorageFreeDays
                        SetValueToDatabaseField(.StorageProdGroupID, drv.Row, enumImportTemplateColumnType.ProductStorageProdGroup) ' ProductStorageProdGroup
                        SetValueToDatabaseField(.InwardScanTypeID, drv.Row, enumImportTemplateColumnType.ProdScanType_In) ' ProdScanType_In
                        SetValueToDatabaseField(.MovementScanTypeID, drv.Row, enumImportTemplateColumnType.ProdScanType_Mvt) ' ProdScanType_Mvt
                        SetValueToDatabaseField(.StocktakeScanTypeID, drv.Row, enumImportTemplateColumnType.ProdScanType_Count) ' ProductCntScanTypeCode
                        SetValueToDatabaseField(.OutwardScanTypeID, drv.Row, enumImportTemplateColumnType.ProdScanType_Out) ' ProductOutScanTypeCode

                        'Serial no, Serial Tracking, controlled and determined by parameter => 'Traceability (pre-defined), enabled by product type  (Defaults are 'Serial & Batch no.Tracking, value entered is analysis and review tickbox and analuysis length tickbox ticked & numbers entered)
                        SetValueToDatabaseField(.SerialBatchLength, drv.Row, enumImportTemplateColumnType.SerialBatchLength)

                        SetValueToDatabaseField(.FIFOAlertDays, drv.Row, enumImportTemplateColumnType.ProdFIFOAlertDays) ' ProdFIFOAlert
                        SetValueToDatabaseField(.NonInventoryItem, drv.Row, enumImportTemplateColumnType.ProdNonInventory) ' ProdNonInventory()
                        SetValueToDatabaseField(.NonSaleableItem, drv.Row, enumImportTemplateColumnType.ProdNonSale) ' ProdNonSale (Yes or blank)
                        SetValueToDatabaseField(.MakeItem, drv.Row, enumImportTemplateColumnType.ProdMakeItem) ' ProdMakeItem        (Blank = 0;  1=Yes)
                        SetValueToDatabaseField(.BuyItem, drv.Row, enumImportTemplateColumnType.ProdBuyItem) ' ProdBuyItem         (Blank = 0;  1=Yes)
                        SetValueToDatabaseField(.AlwaysPackaged, drv.Row, enumImportTemplateColumnType.ProdAlwaysPackaged) ' ProdAlwaysPackaged (Yes or blank)
                        SetValueToDatabaseField(.NoMixedPackages, drv.Row, enumImportTemplateColumnType.ProdPreventMixed) ' ProdPreventMixed    (Blank)

                        SetValueToDatabaseField(.Wastage, drv.Row, enumImportTemplateColumnType.ProdWastage) ' ProdWastage
                        SetValueToDatabaseField(.ShelfLifeIntervalID, drv.Row, enumImportTemplateColumnType.ProdShelfLifeUnit) ' ProdShelfLifeUnit  (e.g. months,weeks,years,days)
                        SetValueToDatabaseField(.ShelfLifeInterval, drv.Row, enumImportTemplateColumnType.ProdShelfLifeNumber) ' ProdShelfLifeNumber (e.g. 12)

                        'Dangerous Goods section-
                        SetValueToDatabaseField(.DGClassID, drv.Row, enumImportTemplateColumnType.ProdDG_Class) ' ProdDG_Class (protected) 'not used anymore (type in shipping desc)
                        SetValueToDatabaseField(.DGSubClassID, drv.Row, enumImportTemplateColumnType.ProdDG_SubClass) ' ProdDG_SubClass
                        SetValueToDatabaseField(.DGUNIDNumber, drv.Row, enumImportTemplateColumnType.ProdDG_UNID) ' ProdDG_UNID
                        SetValueToDatabaseField(.DGShippingDesc, drv.Row, enumImportTemplateColumnType.ProdDG_Shipping) ' ProdDG_Shipping
                        SetValueToDatabaseField(.DGPackGroupID, drv.Row, enumImportTemplateColumnType.ProdDG_PackGroup) ' ProdDG_PackGroup
                        SetValueToDatabaseField(.DGEPGNumber, drv.Row, enumImportTemplateColumnType.ProdDG_EPG) ' ProdDG_EPG
                        SetValueToDatabaseField(.DGPackTypeUOMID, drv.Row, enumImportTemplateColumnType.ProdDG_PackUOM) ' ProdDG_PackUOM
                        SetValueToDatabaseField(.FlashPoint, drv.Row, enumImportTemplateColumnType.ProdDG_FlashPoint) ' ProdDG_FlashPoint

                        SetValueToDatabaseField(.Hazchem, drv.Row, enumImportTemplateColumnType.ProdDG_Hazchem) ' ProdDG_Hazchem
                        SetValueToDatabaseField(.IMDGCodePageNo, drv.Row, enumImportTemplateColumnType.ProdDG_IMDG) ' ProdDG_IMDG

                        SetValueToDatabaseField(.ProtectionID, drv.Row, enumImportTemplateColumnType.ProdDG_ProtCode) ' ProdDG_ProtCode
                        SetValueToDatabaseField(.PoisonSchedule, drv.Row, enumImportTemplateColumnType.ProdDG_Poison) ' ProdDG_Poison
                        SetValueToDatabaseField(.ContainerType, drv.Row, enumImportTemplateColumnType.ProdDG_Container) ' ProdDG_Container

                        SetValueToDatabaseField(.Code, drv.Row, enumImportTemplateColumnType.ProductCode) ' ProductCode
                        SetValueToDatabaseField(.ShortDescription, drv.Row, enumImportTemplateColumnType.ProductShortDesc) ' ProductShortDesc
                        SetValueToDatabaseField(.LongDescription, drv.Row, enumImportTemplateColumnType.ProductLongDesc) ' ProductLongDesc

                        SetValueToDatabaseField(.Notes, drv.Row, enumImportTemplateColumnType.ProdNotes) ' ProdNotes

                        ' The units of measure are processed after every field is read and before
                        ' the defaults below. The server date is fetched once, so every row gets
                        ' the same date.
                        ProcessAllProductUnitsOfMeasure(clsProduct, drv, dtCurrentDate)

                        If .TraceabilityID = 0 Then
                            ' The default applies only when the sheet left traceability at 0. A
                            ' default that Val cannot read as a number also gives 0, so the field
                            ' stays unset.
                            .TraceabilityID = Val(defSerialProducts.GetValue("DEFAULT_TRACE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                        End If

                        ' The same rule applies to the tax rate: the default is used only when the
                        ' imported value is 0.
                        If .TaxRateID = 0 Then .TaxRateID = Val(defInvoiceProducts.GetValue("DEFAULT_TAX", clsDefaultValueVar.EnumReturnValue.DefaultValue))

                        ' This must run after the traceability default above, so a defaulted
                        ' traceability can still pull a batch length from the product type. A
                        ' batch length read from the sheet (non-zero) is never replaced.
                        If .TraceabilityID > 0 And .ProductTypeID > 0 And .SerialBatchLength = 0 Then ' when serialize or batch-size then default date may be overriden by a productType. typically 9999
                            Dim tmpTraceParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("PROD_TRACEABILITY", .TraceabilityID) 'is product batch-size-able?
                            ' Any one of the three flags set to 1 is enough to copy the product
                            ' type's NumField7 into the batch length.
                            If tmpTraceParam.FlagField1 = 1 Or tmpTraceParam.FlagField4 = 1 Or tmpTraceParam.FlagField5 = 1 Then 'all three types of serial tracking
                                Dim tmpProdTypeParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", .ProductTypeID) 'is product batch-size-able?
                                .SerialBatchLength = tmpProdTypeParam.NumField7  ' numField7 holds the default date
                            End If
                        End If
                    End With

                    'add the class to the list
                    tmpProductList.Add(clsProduct)
                    ' The progress bar advances only for imported rows, so it stops short of the
                    ' total when rows are skipped.
                    ProgressIncrement()

                End If
            Next

            ' The shared result is replaced only after every row has been processed. An early exit
            ' or an exception leaves the previous ImportedClass as it was.
            ImportedClass = tmpProductList

            'The function reached this far - must have worked
            WriteProductDataToClass = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Writes the products that WriteProductDataToClass left in ImportedClass: a product whose code
    ''' matched an existing one (ID above 0) is updated, any other is inserted, all in one
    ''' transaction. Unless bSuppressConfirmationMessage, the user confirms first; Cancel returns
    ''' False. The first failure rolls everything back and is reported.
    ''' </summary>
    Private Function WriteProductDataToDB(ByVal bSuppressConfirmationMessage As Boolean) As Boolean

        Dim bReturnValue As Boolean = False

        Try
            Dim lstProducts As List(Of cls_Product) = TryCast(ImportedClass, List(Of cls_Product))
            If lstProducts Is Nothing OrElse lstProducts.Count = 0 Then Exit Try

            If Not bSuppressConfirmationMessage Then
                If _typConnection.chlHandler.MLMsg_Handler("You are about to write directly to the Database" & vbNewLine & "Are you sure?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question) = MsgBoxResult.Cancel Then Exit Try
            End If

            bReturnValue = _typConnection.dbcConnector.BeginTransaction()
            If Not bReturnValue Then Exit Try

            ProgressReset(lstProducts.Count)
            For Each typProduct As cls_Product In lstProducts
                If typProduct.ID > 0 Then
                    bReturnValue = clsProduct.UpdateProduct(typProduct, _typConnection, True)
                Else
                    bReturnValue = clsProduct.InsertProduct(typProduct, _typConnection, True)
                End If
                If Not bReturnValue Then Exit For
                ProgressIncrement()
            Next

            If bReturnValue Then
                bReturnValue = _typConnection.dbcConnector.CommitTransaction
            Else
                _typConnection.dbcConnector.RollbackTransaction()
            End If

            If Not bReturnValue Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                _typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
        End Try

        Return bReturnValue
    End Function

#End Region ' Write Product Data From Table To Class

End Class
