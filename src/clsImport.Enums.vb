' Defines the numeric codes that classify an import: where its rows go, which format a saved error
' list takes, how each cell's value was resolved, and what kind of data each template column
' carries. Every enum member has an explicit integer, with gaps between groups, so new members can
' slot into a group without renumbering the rest. A separate small class holds one element record,
' filled entirely through its constructor and exposed as public fields.
Imports DBConnector
Imports CentralHandlerLibrary.clsGeneral
Imports CentralHandlerLibrary.clsImportExport
Imports CommonLibrary.ClsCommonFunctions


Partial Public Class clsImport
    Implements IDisposable

#Region "REGION: > ENUMERATED LISTS"


    ''' <summary>
    ''' Destinations are spaced in steps of 10, 100 or 1000 rather than numbered one after another.
    ''' Unknown is 0, which is also the value an uninitialised variable of this enum holds, so an
    ''' unset destination reads as Unknown.
    ''' </summary>
    Public Enum enumImportGenDestinationType
        Unknown = 0
        Pricing = 1
        Debtor = 20
        Creditor = 30
        IMS_Product = 40
        WMS_Product = 50
        TMS_FuelTransactions = 100
        CreditorInvoice = 200
        GLBudget = 1000
        GLRevisedBudget = 1001
        GenericNonSpecific = 9999
    End Enum

    ''' <summary>
    ''' Offers two save formats. Unknown (0) is what an unset variable of this type holds, so a
    ''' caller that never picks a format gets Unknown rather than either real format.
    ''' </summary>
    Public Enum enumImportSaveErrorsFileType
        Unknown = 0
        CSVForExcelOnly = 1
        FlatText = 2

    End Enum

    ''' <summary>
    ''' Records how a cell got its value. ValueNoMatch is set at 9, leaving room after the three
    ''' resolved states (mapped, matched, direct) so more can be added without renumbering.
    ''' </summary>
    Public Enum enumImportCellStatus
        Unknown = 0
        ValueIsMapped = 1
        ValueIsMatched = 2
        ValueDirect = 3
        ValueNoMatch = 9
    End Enum
    ''' <summary>
    ''' Column types are grouped by numeric range, for example 10 to 18 for debtor fields, 100 to
    ''' 183 for product fields, 200 to 212 for dangerous goods, blocks at 350, 400 and 450 for three
    ''' alternative units, 600 to 626 for pricing text, 1000 and up for pricing numbers, and 10000
    ''' and up for ratecards. Because each member has an explicit number, changing one changes the
    ''' integer seen by any code or data keyed on it.
    ''' </summary>
    Public Enum enumImportTemplateColumnType
        Unknown = 0

        DebtorCode = 10
        DebtorName = 11
        PrincipalCode = 12
        PrincipalName = 13
        CustomerGroupCode = 14
        CustomerGroupDesc = 15
        ChargeTypeCode = 16
        ChargeTypeDesc = 17
        DebtorAddressLink = 18

        CreditorCode = 20
        CreditorName = 21
        CreditorAddressLink = 22

        CarrierCode = 25
        CarrierDesc = 26

        SubcontractorCode = 30
        SubcontractorDesc = 31

        CommodityCode = 40
        CommodityDesc = 41

        UnitOfMeasureCode = 50
        UnitOfMeasureDesc = 51
        UnitOfMeasureShortDesc = 52
        UnitOfMeasureTypeCode = 53 'e.g. PACK or CONTAINER
        SenderReceiver = 54

        ProductCode = 100
        ProductShortDesc = 101
        ProductLongDesc = 102
        ProductGroupCode = 103
        ProductGroupDesc = 104
        ProductTypeCode = 105
        ProductTypeDesc = 106
        ProductStyleCode = 107
        ProductStyleDesc = 108
        ProductStorageProdGroup = 109
        Product_Name = 110
        Product_Package_Description = 111
        Product_Size = 112
        EPOS_Description1 = 113
        EPOS_Description2 = 114
        EPOS_Description3 = 115

        ProductUOMPurchase = 150
        ProductUOMStorage = 155
        ProductUOMSales = 160
        ProductUOMShipping = 161

        ProdPackSize = 165
        ProdTaxCode = 166
        ProdTraceability = 167       'Needs a Y/N
        ProdCostPrice = 168
        ProdFIFOAlertDays = 169

        ProdNonInventory = 170
        ProdNonSale = 171
        ProdMakeItem = 172
        ProdBuyItem = 173
        ProdAlwaysPackaged = 174
        ProdPreventMixed = 175
        ProdWastage = 176
        ProdShelfLifeUnit = 177
        ProdShelfLifeNumber = 178
        ProdNotes = 179
        ProdCreationDate = 180
        ProdSaleable = 181
        ProdUOMCostPrice = 182
        ProdUOMDescription = 183

        'Dangerous Goods
        ProdDG_Class = 200
        ProdDG_SubClass = 201
        ProdDG_UNID = 202
        ProdDG_Shipping = 203
        ProdDG_PackGroup = 204
        ProdDG_EPG = 205
        ProdDG_PackUOM = 206
        ProdDG_FlashPoint = 207
        ProdDG_Hazchem = 208
        ProdDG_IMDG = 209
        ProdDG_ProtCode = 210
        ProdDG_Poison = 211
        ProdDG_Container = 212

        ProdStorageFreeDays = 250
        ProdStorageLocationType = 251    'Description is entered here
        ProdScanType_In = 270
        ProdScanType_Mvt = 271
        ProdScanType_Count = 272
        ProdScanType_Out = 273
        SerialBatchLength = 274

        ProdLength = 300
        ProdWidth = 301
        ProdHeight = 302
        ProdVolume = 303
        ProdWeight = 304
        ProdMinFillWeight = 310
        ProdMaxFillWeight = 311
        ProdTargetWeight = 312
        ProdDeclaredWeight = 313
        ProdBarcode = 320
        ProdGTINBarcode = 321
        ProdSKUCode = 325
        ProdListPrice = 330
        ProdListPriceDate = 331

        'Alternative Units

        ALT1_UOMCode = 350
        ALT1_ConversionQty = 351
        ALT1_UOMDescription = 352

        ALT1_Length = 355
        ALT1_Width = 356
        ALT1_Height = 357
        ALT1_Volume = 358
        ALT1_Weight = 359
        ALT1_MinFillWeight = 365
        ALT1_MaxFillWeight = 366
        ALT1_TargetWeight = 367
        ALT1_DeclaredWeight = 368
        ALT1_Barcode = 370
        ALT1_GTINBarcode = 371
        ALT1_SKUCode = 372
        ALT1_ListPrice = 375
        ALT1_ListPriceDate = 376
        ALT1_CostPrice = 377
        ALT1_Saleable = 380
        ALT1_IsAltSalesUOM = 381
        ALT1_CommodityCode = 382

        ALT2_UOMCode = 400
        ALT2_ConversionQty = 401
        ALT2_UOMDescription = 402

        ALT2_Length = 405
        ALT2_Width = 406
        ALT2_Height = 407
        ALT2_Volume = 408
        ALT2_Weight = 409
        ALT2_MinFillWeight = 415
        ALT2_MaxFillWeight = 416
        ALT2_TargetWeight = 417
        ALT2_DeclaredWeight = 418
        ALT2_Barcode = 420
        ALT2_GTINBarcode = 421
        ALT2_SKUCode = 422
        ALT2_ListPrice = 425
        ALT2_ListPriceDate = 426
        ALT2_CostPrice = 427
        ALT2_Saleable = 430
        ALT2_IsAltSalesUOM = 431
        ALT2_CommodityCode = 432

        ALT3_UOMCode = 450
        ALT3_ConversionQty = 451
        ALT3_UOMDescription = 452

        ALT3_Length = 455
        ALT3_Width = 456
        ALT3_Height = 457
        ALT3_Volume = 458
        ALT3_Weight = 459
        ALT3_MinFillWeight = 465
        ALT3_MaxFillWeight = 466
        ALT3_TargetWeight = 467
        ALT3_DeclaredWeight = 468
        ALT3_Barcode = 480
        ALT3_GTINBarcode = 481
        ALT3_SKUCode = 482
        ALT3_ListPrice = 485
        ALT3_ListPriceDate = 486
        ALT3_CostPrice = 487
        ALT3_Saleable = 490
        ALT3_IsAltSalesUOM = 491
        ALT3_CommodityCode = 492

        WarehouseCode = 500
        WarehouseDesc = 501
        ServiceCode = 510
        ServiceDesc = 511
        ServiceCodeTypeCode = 512
        ServiceCodeTypeDesc = 513
        PackageTypeCode = 515
        PackageTypeDesc = 516

        'Pricing CHAR values
        DepotFromCode = 600
        DepotFromName = 601
        DepotToCode = 605
        DepotToDesc = 606
        LoadTypeCode = 610
        LoadTypeDesc = 611
        VehicleTypeCode = 615
        VehicleTypeDesc = 616
        RouteCode = 620
        RouteDesc = 621
        DriverCode = 625
        DriverDesc = 626

        'Pricing FLOAT values
        Basic_Charge = 1000
        Cubic_Conversion = 1001
        MinimumCharge = 1002
        ChargePerEachitem = 1003

        EffectiveDate = 1004
        ExpiryDate = 1005
        ReviewDate = 1006

        QtyBreakTextFrom = 1007
        QtyBreakTextTo = 1008
        QtyBreakNumericFrom = 1009
        QtyBreakNumericTo = 1010

        FlatOrCumulative = 1011
        ValueAddingType = 1012

        FromPUDAreaCode = 1020
        ToPUDAreaCode = 1030

        ChargeZoneCode = 1040
        ChargeZoneDesc = 1041
        PricingItemCode = 1042
        PricingItemDesc = 1043

        FromDeliveryZoneCode = 1050
        ToDeliveryZoneCode = 1060

        SubcontractorZoneCode = 1065
        SubcontractorZoneDesc = 1066
        SubcontractorChargeAccount = 1067

        PricingCalcMethod = 1070

        TotalCubicRange = 1080
        TotalItemRange = 1082

        FreightTypeCode = 1085
        FreightTypeDesc = 1086
        TransportModeCode = 1090
        TransportModeDesc = 1091

        Rate_Per_Unit = 1100
        Rate_Fixed_Price = 1101

        MaximumQty = 1110
        MaximumQtyType = 1111

        ''' <summary>
        ''' Ratecard fields start at 10000, above every other group, so the pricing range below can
        ''' grow up to 9999 without overlapping them.
        ''' </summary>
        Ratecard_Type = 10000
        Ratecard_Break = 10001
        Ratecard_Filter = 10002
        Ratecard_ItemNo = 10003
        Ratecard_Name = 10004
        Ratecard_Number = 10005
        Ratecard_RunRate = 10006
        Ratecard_Source = 10007
        Ratecard_Service = 10008
        Ratecard_Return_Reciprocal = 10009
        Ratecard_Band = 10010
        Ratecard_Filter_Value = 10011


    End Enum

#End Region

End Class

''' <summary>
''' Holds one element's data: an integer Val, a value and a set string for each of code sets A and
''' B, a set string for C, and a Bars string. There is no value field for set C.
''' </summary>
Public Class cls_Code128Element
    Public Val As Integer
    Public CodeAValue As Integer
    Public CodeBValue As Integer
    Public CodeASet As String
    Public CodeBSet As String
    ''' <summary>
    ''' codeCSet begins in lowercase, unlike CodeASet and CodeBSet. Visual Basic ignores case, so
    ''' only callers written in case-sensitive .NET languages see the difference.
    ''' </summary>
    Public codeCSet As String
    Public Bars As String


    ''' <summary>
    ''' Copies each argument into the field of the same role with no checking, so null or empty
    ''' strings are stored as given. The argument order differs from the field order: each set
    ''' string is passed before its value, as in (val, aSet, aValue, bSet, bValue, cSet, bars).
    ''' </summary>
    Public Sub New(ByVal iVal As Integer, ByVal sCodeASet As String, ByVal iCodeAValue As Integer, ByVal sCodeBSet As String, ByVal iCodeBValue As Integer, ByVal sCodeCSet As String, ByVal sBars As String)
        Val = iVal
        CodeAValue = iCodeAValue
        CodeBValue = iCodeBValue
        CodeASet = sCodeASet
        CodeBSet = sCodeBSet
        codeCSet = sCodeCSet
        Bars = sBars
    End Sub
End Class
