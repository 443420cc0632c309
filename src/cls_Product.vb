''' <summary>
''' One row of the Product table, with the child lists that clsProduct saves beside it and the
''' looked-up codes and descriptions (fields starting with "_") that GetProduct fills for display.
''' </summary>
<icsSync.cls_Sync.Table("Product", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Product
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' ID is the only field here marked Sync:=False, while every other attributed column below is
    ''' marked Sync:=True. A new column would need its own Field attribute to match its neighbours.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public PrincipalID As Long
    ''' <summary>
    ''' The string fields start as "", so a freshly created product never holds Nothing in its text.
    ''' Code that builds text from them can rely on that until a caller assigns Nothing.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public Code As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public LongDescription As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ShortDescription As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DGClassID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DGSubClassID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DGPackGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DGShippingDesc As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public DGUNIDNumber As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public TraceabilityID As Long
    ''' <summary>
    ''' The YesNoType flags start as No. A new product is therefore an inventory item and a saleable
    ''' item, and is neither bought nor made, until these are set.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public NonInventoryItem As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public NonSaleableItem As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public BuyItem As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public MakeItem As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public SOH_UOMID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Purchase_UOMID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Storage_UOMID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Sales_UOMID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Shipping_UOMID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public TaxRateID As Long
    ''' <summary>
    ''' PackSize, CostPrice and the other Decimal fields start at 0. The Date fields, such as
    ''' DateCreated, start at Date.MinValue (1 January of year 1). On an unfilled product a zero or
    ''' that minimum date is all these fields hold.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public PackSize As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public CostPrice As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public KiloPriced As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public FIFOAlertDays As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public Notes As String = ""
    ''' <summary>
    ''' Unlike every other YesNoType flag in this class, Active defaults to Yes, so a new product is
    ''' active unless the caller clears it.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(Sync:=True)> Public DateCreated As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public DGEPGNumber As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public DGPackTypeUOMID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public FormulaID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public FlashPoint As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public Hazchem As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public SDSEffectiveDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public IMDGCodePageNo As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProtectionID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public PoisonSchedule As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ContainerType As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public SpecificGravity As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public ExciseDutyID As Long
    ''' <summary>
    ''' Each last-cost value sits beside a date field (LastCostDate, LastPurchaseDate,
    ''' LastProductionDate). Nothing in this class ties a cost to its date, so setting one leaves
    ''' the other as it was.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastCostDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastPurchaseCost As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastPurchaseDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastLabourCost As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastOverheadCost As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastMaterialCost As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastExternalProcCost As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastPackagingCost As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastProductionDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastLandedCost As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public CustomerID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public AlwaysPackaged As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' ShelfLifeInterval and RcptTestInterval are each stored beside their own ID field. The class
    ''' keeps each number and its ID as separate values and does not link them.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public ShelfLifeInterval As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ShelfLifeIntervalID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public MfgDateRequired As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public Wastage As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public RcptTestInterval As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public RcptTestIntervalID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastRcptTestDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public COARequired As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public MandQARelease As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public ReceiptQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public CompletionQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DespatchQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public BatchStartQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public BatchFinishQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public BatchIntervalQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ShiftStartQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ShiftFinishQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public BatchIssueQuSetID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public NoMixedPackages As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public QATestInterval As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public PurchaserID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public CostMethodID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public PackagePrefixID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ServingSize As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public PosRelDateFormatID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public IsPrototypeFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public PurchasingOfficerID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public PurchasingMethodID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ReplenishMethodID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public SundryItem As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' CreatedByID and UpdatedByID are the only fields whose Field attribute names a dependant
    ''' class, ICS_Security.cls_User, with GUIDLookup on the User table. The other ID fields carry
    ''' no lookup settings.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UpdatedByID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public SalesNotes As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public SalesDescription As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public FileMakerExternalID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductLineID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductSeriesID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public InwardScanTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public OutwardScanTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public StocktakeScanTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public MovementScanTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public FreeStorageDays As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public SerialBatchLength As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public StorageProdGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DefaultSalesOrderTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductSalesGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductFinanceGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public PriorityReleaseFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public IsKitProduct As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public IsKitAssembledPrePick As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public KitDescription As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public WEBBodyText As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public CycleCountCategoryID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public AcceptableCountVariance As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public WMSProductID As Long
    ''' <summary>
    ''' The three colour object IDs are separate columns rather than a list. Each carries its own
    ''' Sync:=True attribute and is set on its own.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductColourObjectID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductColourObjectID2 As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductColourObjectID3 As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductMaterialID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductColourID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public MFGProgrammingCode As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductStatsGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public IsAccessoryKit As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductSizeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProductStyleID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DepartmentID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public useMFGProductGrainOrientation As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public WeightTowball As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public WeightTare As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public WeightLoading As Decimal
    ''' <summary>
    ''' This is the last field with a Field attribute. None of the members below carry one.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public IncludeSlipSheet As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>Saved only when _ImageHasChanged is True.</summary>
    Public ProductImage As Image

    ' Child rows, saved by clsProduct.UpdateProduct and InsertProduct.
    Public AlternateProducts As cls_ProdAltProd() = New cls_ProdAltProd() {}
    ''' <summary>
    ''' These child arrays start as empty arrays, not Nothing, so a loop or a .Length check on a new
    ''' product sees 0 items. Adding to an array means building a new array, for example with ReDim
    ''' Preserve, while the List fields take Add.
    ''' </summary>
    Public AlternateUnitOfMeasures As cls_ProdAltUOM() = New cls_ProdAltUOM() {}
    ''' <summary>
    ''' ProductBinClass, LockedProducts and ProductStyleLines are Lists created with the product.
    ''' Items can be added with Add without first checking for Nothing.
    ''' </summary>
    Public ProductBinClass As New List(Of cls_ProductBinClass)
    ''' <summary>
    ''' KitProducts is an empty array whatever IsKitProduct holds. The class does not tie the flag
    ''' to the array's contents.
    ''' </summary>
    Public KitProducts As cls_ProdKitProd() = New cls_ProdKitProd() {}
    Public ReportingGroups As cls_ProdReportGroup() = New cls_ProdReportGroup() {}
    Public LockedProducts As New List(Of cls_LockedProducts)
    Public ProductStyleLines As New List(Of cls_ProductStyleLine)
    ''' <summary>
    ''' UpdateProductCost is created with the product, so it is never Nothing on a new instance.
    ''' cls_MFG_WorkCentre creates its own cls_UpdateProductCost the same way.
    ''' </summary>
    Public UpdateProductCost As New cls_UpdateProductCost
    ''' <summary>
    ''' ProductDescription is the one child object with no New. It stays Nothing until assigned, so
    ''' reading its members on a new product fails unless it has been set first.
    ''' </summary>
    Public ProductDescription As cls_ProductDescription
    ''' <summary>
    ''' CustomFields is created with the product, so its members can be read on a new instance
    ''' without a Nothing check.
    ''' </summary>
    Public CustomFields As New cls_ProductCustomFields

    ' Values as loaded, and flags for the save.
    Public _ImageHasChanged As Boolean
    ''' <summary>
    ''' _UpdateFormulaPrototypeFlag is a plain Boolean and starts False. No code in this class sets
    ''' it or reads it alongside IsPrototypeFlag.
    ''' </summary>
    Public _UpdateFormulaPrototypeFlag As Boolean
    ''' <summary>
    ''' _PrevPrototypeFlag is a separate copy beside IsPrototypeFlag and defaults to No. It changes
    ''' only when code assigns it, so both must be filled on load for the pair to show what was
    ''' loaded.
    ''' </summary>
    Public _PrevPrototypeFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' _OrigTraceabilityID is a second copy beside TraceabilityID. It changes only when code
    ''' assigns it, so a loader must fill both for any later comparison to see the loaded value.
    ''' </summary>
    Public _OrigTraceabilityID As Long

    ' Looked-up codes and descriptions.
    Public _PrincipalCode As String = ""
    ''' <summary>
    ''' The looked-up strings default to "", so a product whose lookups were never filled reads as
    ''' empty text rather than Nothing.
    ''' </summary>
    Public _PrincipalDescription As String = ""
    Public _ProductGroupCode As String = ""
    Public _ProductGroupDescription As String = ""
    Public _DGClassCode As String = ""
    Public _DGClassDescription As String = ""
    Public _DGSubClassCode As String = ""
    Public _DGSubClassDescription As String = ""
    Public _DGPackGroupCode As String = ""
    Public _DGPackGroupDescription As String = ""
    Public _ProductTypeCode As String = ""
    Public _ProductTypeDescription As String = ""
    Public _TaxRateCode As String = ""
    Public _TaxRateDescription As String = ""
    ''' <summary>
    ''' _ExciseCode has no matching description field, unlike the code and description pairs around
    ''' it.
    ''' </summary>
    Public _ExciseCode As String = ""
    Public _SOH_UOM_Code As String = ""
    Public _SOH_UOM_Description As String = ""
    Public _Purchase_UOM_Code As String = ""
    Public _Purchase_UOM_Description As String = ""
    Public _Sales_UOM_Code As String = ""
    Public _Sales_UOM_Description As String = ""
    Public _Storage_UOM_Code As String = ""
    Public _Storage_UOM_Description As String = ""
    Public _DGPackTypeUOMCode As String = ""
    Public _DGPackTypeUOMDescription As String = ""
    ''' <summary>
    ''' The style code and description formats are looked-up strings held beside ProductStyleID and
    ''' ProductStyleLines. They start empty until filled.
    ''' </summary>
    Public _ProductStyleCodeFormat As String = ""
    Public _ProductStyleDescriptionFormat As String = ""
    ''' <summary>
    ''' _PrincipalUseCycleCount defaults to No, so a product whose principal was never looked up
    ''' reads as not using cycle counts.
    ''' </summary>
    Public _PrincipalUseCycleCount As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' _TaxRate, _ExciseRate and _ExciseUOMID are looked-up numbers, not text, and default to 0. An
    ''' unfilled product therefore reads a zero tax rate, a zero excise rate and an excise unit ID
    ''' of 0.
    ''' </summary>
    Public _TaxRate As Decimal
    Public _ExciseRate As Decimal
    Public _ExciseUOMID As Long

    ''' <summary>
    ''' A shallow copy: the child lists and objects are shared with this product.
    ''' </summary>
    Public Function Clone() As Object
        ' MemberwiseClone also copies the inherited cls_Sync fields. The result is typed as
        ' Object, so callers cast it back, for example DirectCast(p.Clone(), cls_Product). Value
        ' and string fields can then change on the copy alone. The arrays and lists stay shared,
        ' so editing an element changes both products, but assigning a new array or list to one
        ' leaves the other untouched.
        Return Me.MemberwiseClone()
    End Function
End Class
