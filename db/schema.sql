-- The database of DBStructure's jobs, in T-SQL. Statements are separated by lines holding only GO.
-- Parameters: every list of codes (states, countries, yes/no, preference groups, ...) is a row of
-- [Param], grouped by its [Param] name; [Param_ML] holds a row's translations by language.
CREATE TABLE [Param] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Param] NVARCHAR(100) NOT NULL,
    [Code] NVARCHAR(100) NULL,
    [Description] NVARCHAR(255) NULL,
    [Value] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [SortOrder] INT NULL,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [TextField4] NVARCHAR(MAX) NULL,
    [TextField5] NVARCHAR(255) NULL,
    [TextField6] NVARCHAR(255) NULL,
    [TextField7] NVARCHAR(255) NULL,
    [TextField8] NVARCHAR(255) NULL,
    [TextField9] NVARCHAR(255) NULL,
    [TextField10] NVARCHAR(255) NULL,
    [TextField11] NVARCHAR(255) NULL,
    [TextField12] NVARCHAR(255) NULL,
    [TextField13] NVARCHAR(255) NULL,
    [TextField14] NVARCHAR(255) NULL,
    [TextField15] NVARCHAR(255) NULL,
    [NumField1] DECIMAL(18,4) NULL,
    [NumField2] DECIMAL(18,4) NULL,
    [NumField3] DECIMAL(18,4) NULL,
    [NumField4] DECIMAL(18,4) NULL,
    [NumField5] DECIMAL(18,4) NULL,
    [NumField6] DECIMAL(18,4) NULL,
    [NumField7] DECIMAL(18,4) NULL,
    [NumField8] DECIMAL(18,4) NULL,
    [NumField9] DECIMAL(18,4) NULL,
    [NumField10] DECIMAL(18,4) NULL,
    [NumField11] DECIMAL(18,4) NULL,
    [NumField12] DECIMAL(18,4) NULL,
    [NumField13] DECIMAL(18,4) NULL,
    [FlagField1] INT NULL,
    [FlagField2] INT NULL,
    [FlagField3] INT NULL,
    [FlagField4] INT NULL,
    [FlagField5] INT NULL,
    [DateField1] DATETIME NULL,
    [DateField2] DATETIME NULL,
    [DateField3] DATETIME NULL,
    [DateField4] DATETIME NULL,
    [DateField5] DATETIME NULL,
    [Password] NVARCHAR(255) NULL,
    [RowBackColour] INT NULL,
    [IsModified] INT NULL,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID(),
    [UpdateDateTimeOffset] DATETIMEOFFSET NULL
)
GO
CREATE TABLE [Param_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ParamID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(100) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [ML_Messages] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(100) NOT NULL,
    [Message] NVARCHAR(1000) NULL
)
GO
CREATE TABLE [ClientPreferences] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GroupNameID] INT NOT NULL,
    [FieldName] NVARCHAR(100) NOT NULL,
    [DefaultID] INT NOT NULL DEFAULT 0,
    [DefaultCode] NVARCHAR(100) NULL,
    [DefaultDesc] NVARCHAR(255) NULL,
    [Hide] INT NOT NULL DEFAULT 0,
    [Mandatory] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [Address] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Address] NVARCHAR(500) NULL,
    [Postcode] NVARCHAR(20) NULL,
    [Suburb] NVARCHAR(100) NULL,
    [StateID] INT NULL,
    [CountryID] INT NULL,
    [AddressHash] NVARCHAR(100) NULL,
    [Latitude] DECIMAL(18,8) NULL,
    [Longitude] DECIMAL(18,8) NULL
)
GO
-- Sync: one row per class or Param group that is synced, per warehouse, and the steps run before
-- or after its sync (MethodName "Assembly.Class.Method"; HostId and RunModeId are Param rows).
CREATE TABLE [SyncConfig] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ClassName] NVARCHAR(255) NOT NULL,
    [SyncDirectionParamID] INT NOT NULL DEFAULT 0,
    [SyncRequestDateTime] DATETIMEOFFSET NULL,
    [LastUpdated] DATETIMEOFFSET NULL,
    [LastGetSyncDateTime] DATETIMEOFFSET NULL,
    [LastGetSyncGUID] UNIQUEIDENTIFIER NULL,
    [LastPostSyncDateTime] DATETIMEOFFSET NULL,
    [LastPostSyncGUID] UNIQUEIDENTIFIER NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [GUID] UNIQUEIDENTIFIER NULL,
    [ChunkSizeGET] INT NOT NULL DEFAULT 0,
    [ChunkSizePOST] INT NOT NULL DEFAULT 0,
    [WarehouseId] INT NOT NULL DEFAULT 0,
    [UpdateDateTimeOffset] DATETIMEOFFSET NULL,
    [SyncInterval] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SyncStatus] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SyncConfigProcess] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SyncConfigId] INT NOT NULL DEFAULT 0,
    [HostId] INT NOT NULL DEFAULT 0,
    [RunModeId] INT NOT NULL DEFAULT 0,
    [SequenceNo] INT NOT NULL DEFAULT 0,
    [MethodName] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID(),
    [UpdateDateTimeOffset] DATETIMEOFFSET NULL
)
GO
CREATE TABLE [WMS_Warehouse] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID(),
    [ContactPerson] NVARCHAR(100) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [LocalServerMachineName] NVARCHAR(100) NULL,
    [OrderNumberPrefix] NVARCHAR(20) NULL,
    [WarehouseImage] VARBINARY(MAX) NULL,
    [AddressID] INT NOT NULL DEFAULT 0,
    [BranchID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [SingleBinProduct] INT NOT NULL DEFAULT 0,
    [InStocktake] INT NOT NULL DEFAULT 0,
    [RequireDefaultBin] INT NOT NULL DEFAULT 0,
    [DepotID] INT NOT NULL DEFAULT 0,
    [WIPBinLocationID] INT NOT NULL DEFAULT 0,
    [FGBinLocationID] INT NOT NULL DEFAULT 0,
    [ReceiptLocationID] INT NOT NULL DEFAULT 0,
    [DespatchLocationID] INT NOT NULL DEFAULT 0,
    [CrossDockBinLocationID] INT NOT NULL DEFAULT 0,
    [RFBarcodeFlag] INT NOT NULL DEFAULT 0,
    [OperatorPickFlag] INT NOT NULL DEFAULT 0,
    [IsShipper] INT NOT NULL DEFAULT 0,
    [ParentWarehouseID] INT NOT NULL DEFAULT 0,
    [UseCycleCounting] INT NOT NULL DEFAULT 0,
    [DropShipLocationID] INT NOT NULL DEFAULT 0,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [StkTransferAdjustmentsLocationID] INT NOT NULL DEFAULT 0,
    [AllocationSequence] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_Warehouse_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WMS_WarehouseID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [ContactPerson] NVARCHAR(100) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL
)
GO
CREATE TABLE [WMS_WarehouseTargets] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL,
    [TargetMonth] INT NOT NULL DEFAULT 0,
    [AvgPerSale] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ItemsPerTxn] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [StoreTarget] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- Users and their rights (ICS_Security): a user belongs to user groups, a group holds function
-- groups, a function group holds functions ([Function], by Code). SuperUser = 1 may run every function.
CREATE TABLE [User] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Username] NVARCHAR(50) NOT NULL,
    [Name] NVARCHAR(100) NULL,
    [Password] NVARCHAR(255) NULL,
    [Email] NVARCHAR(255) NULL,
    [AuthorisationLevelID] INT NULL,
    [DefaultWarehouseID] INT NULL,
    [DefaultDepotID] INT NULL,
    [SuperUser] INT NOT NULL DEFAULT 0,
    [DriverID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [PDAUserFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [User_UserGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UserID] INT NOT NULL,
    [UserGroupID] INT NOT NULL
)
GO
CREATE TABLE [UserGroup_FunctionGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UserGroupID] INT NOT NULL,
    [FunctionGroupID] INT NOT NULL
)
GO
CREATE TABLE [Function_FunctionGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FunctionID] INT NOT NULL,
    [FunctionGroupID] INT NOT NULL
)
GO
CREATE TABLE [Function] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(100) NOT NULL,
    [Description] NVARCHAR(255) NULL
)
GO
-- Routes: a RouteHeader's stops in [RouteLines]; RefType 1 points at a [TMS_Depot], 2 at a
-- [PickupDeliveryArea], 3 is a free-text stop named by Description.
CREATE TABLE [RouteLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RouteHeaderID] INT NOT NULL,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [RefType] INT NOT NULL DEFAULT 0,
    [Distance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Sequence] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_Depot] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(100) NULL,
    [Name] NVARCHAR(255) NULL,
    [ContactPerson] NVARCHAR(255) NULL,
    [AddressID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [BranchID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [RMWarehouseID] INT NOT NULL DEFAULT 0,
    [TimeZoneID] INT NOT NULL DEFAULT 0,
    [VirtualDepot] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PickupDeliveryArea] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(100) NULL,
    [Description] NVARCHAR(255) NULL,
    [DepotID] INT NOT NULL DEFAULT 0,
    [DeliveryZoneID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [LastUpdated] DATETIME NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [OnforwardFlag] INT NOT NULL DEFAULT 0,
    [OnforwarderID] INT NOT NULL DEFAULT 0,
    [DepotFlag] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PricingHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PricingCodeID] INT NOT NULL,
    [PricingTypeID] INT NULL,
    [PricingTableID_1] INT NOT NULL DEFAULT 0,
    [PricingTableID_2] INT NOT NULL DEFAULT 0,
    [PricingTableID_3] INT NOT NULL DEFAULT 0,
    [PricingTableID_4] INT NOT NULL DEFAULT 0,
    [PricingTableID_5] INT NOT NULL DEFAULT 0,
    [PricingTableID_6] INT NOT NULL DEFAULT 0,
    [PricingTableID_7] INT NOT NULL DEFAULT 0,
    [PricingTableID_8] INT NOT NULL DEFAULT 0,
    [PricingTableID_9] INT NOT NULL DEFAULT 0,
    [PricingTableTypeID_1] INT NULL,
    [PricingTableTypeID_2] INT NULL,
    [PricingTableTypeID_3] INT NULL,
    [PricingTableTypeID_4] INT NULL,
    [PricingTableTypeID_5] INT NULL,
    [PricingTableTypeID_6] INT NULL,
    [PricingTableTypeID_7] INT NULL,
    [PricingTableTypeID_8] INT NULL,
    [PricingTableTypeID_9] INT NULL
)
GO
CREATE TABLE [PricingEffectiveDate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PricingHeaderID] INT NOT NULL,
    [EffectiveDate] DATETIME NOT NULL,
    [EndDate] DATETIME NULL,
    [ReviewDate] DATETIME NULL,
    [UseEndDate] INT NOT NULL DEFAULT 0,
    [FixedValue] DECIMAL(18,4) NULL,
    [MinimumValue] DECIMAL(18,4) NULL,
    [ClaimAmount] DECIMAL(18,4) NULL,
    [MaximumQty] DECIMAL(18,4) NULL,
    [MaximumQtyTypeEnum] INT NULL,
    [SupplierID] INT NULL,
    [Notes] NVARCHAR(1000) NULL
)
GO
CREATE TABLE [PricingQuantityBreak] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PricingEffectiveDateID] INT NOT NULL,
    [QtyFrom] DECIMAL(18,4) NULL,
    [QtyTo] DECIMAL(18,4) NULL,
    [FixedValue] DECIMAL(18,4) NULL,
    [ValuePerUnit] DECIMAL(18,4) NULL
)
GO
CREATE TABLE [PromotionPrice] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(100) NULL,
    [Description] NVARCHAR(255) NULL,
    [IsSalesOrder] INT NOT NULL DEFAULT 1,
    [CustomerID] INT NULL,
    [CustomerGroupID] INT NULL,
    [CreditorID] INT NULL,
    [CreditorGroupID] INT NULL,
    [WarehouseID] INT NULL,
    [ProductID] INT NULL,
    [ProductGroupID] INT NULL,
    [MinQty] DECIMAL(18,4) NULL,
    [FreeProductID] INT NULL,
    [FreeQty] DECIMAL(18,4) NULL,
    [FreeUOMID] INT NULL,
    [FreeUnitPrice] DECIMAL(18,4) NULL,
    [StartDate] DATETIME NOT NULL,
    [EndDate] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [PriceLevel] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(100) NULL,
    [Description] NVARCHAR(255) NULL,
    [DiscountLevel] DECIMAL(18,4) NULL
)
GO
-- A lookup's translations: [PickupDeliveryArea_ML] holds an area's code and description in one language.
CREATE TABLE [PickupDeliveryArea_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickupDeliveryAreaID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(100) NULL,
    [Description] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL
)
GO
-- Grid definitions: a grid's query ([SQL_Statements]) and its columns ([GridInfo]), both by Name.
CREATE TABLE [SQL_Statements] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(100) NOT NULL,
    [SQL_Statement] NVARCHAR(MAX) NULL,
    [Order_By] NVARCHAR(255) NULL,
    [ManualList] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [IncludeSummary] INT NOT NULL DEFAULT 0,
    [IsModified] INT NOT NULL DEFAULT 0,
    [PreventInstantSearch] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [Title] NVARCHAR(255) NULL DEFAULT ''
)
GO
CREATE TABLE [GridInfo] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(100) NOT NULL,
    [DBFieldName] NVARCHAR(100) NULL,
    [HeaderText] NVARCHAR(255) NULL,
    [Format] NVARCHAR(50) NULL,
    [Position] INT NOT NULL DEFAULT 0,
    [ColWidth] INT NOT NULL DEFAULT 0,
    [Alignment] INT NOT NULL DEFAULT 0,
    [IsWideColumn] INT NOT NULL DEFAULT 0,
    [ReadonlyFlag] INT NOT NULL DEFAULT 0,
    [Search_IsDefault] INT NOT NULL DEFAULT 0,
    [FieldType] INT NOT NULL DEFAULT 0,
    [WebColWidth] INT NOT NULL DEFAULT 0,
    [FixedWidth] INT NOT NULL DEFAULT 0,
    [Search_Type] INT NOT NULL DEFAULT 0,
    [Search_Category] INT NOT NULL DEFAULT 0,
    [IsReferenceField] INT NOT NULL DEFAULT 0,
    [ParameterName] NVARCHAR(100) NULL,
    [MenuName] NVARCHAR(100) NULL,
    [IsDisplayingCode] INT NOT NULL DEFAULT 0,
    [SummaryType] INT NOT NULL DEFAULT 0,
    [URLFormat] NVARCHAR(255) NULL,
    [URLDataField] NVARCHAR(100) NULL,
    [Target] NVARCHAR(50) NULL,
    [WebImageHeight] INT NOT NULL DEFAULT 0,
    [EditorType] INT NOT NULL DEFAULT 0,
    [ColumnHeaderImageID] INT NOT NULL DEFAULT 0,
    [IsAlwaysExport] INT NOT NULL DEFAULT 0,
    [WebTooltip] NVARCHAR(255) NULL
)
GO
CREATE TABLE [GridInfo_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GridInfoID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [HeaderText] NVARCHAR(255) NULL,
    [ColWidth] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseCredit] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditNo] NVARCHAR(50) NULL,
    [Charged] INT NOT NULL DEFAULT 0,
    [ChargedID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(100) NULL,
    [CreditDate] DATETIME NULL,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [RequestPrinted] INT NOT NULL DEFAULT 0,
    [PickingSlipPrinted] INT NOT NULL DEFAULT 0,
    [DespatchDocketPrinted] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [ReceiverManFlag] INT NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverAreaID] INT NOT NULL DEFAULT 0,
    [CarrierID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [RequestedByID] INT NOT NULL DEFAULT 0,
    [AcceptedByID] INT NOT NULL DEFAULT 0,
    [DespatchedByID] INT NOT NULL DEFAULT 0,
    [AllowEarlyFlag] INT NOT NULL DEFAULT 1,
    [ReceiverName] NVARCHAR(255) NULL,
    [ReceiverContactName] NVARCHAR(255) NULL,
    [ReceiverTelephoneNo] NVARCHAR(255) NULL,
    [ConsignmentRef] NVARCHAR(255) NULL,
    [Instructions] NVARCHAR(MAX) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [DespatchNotes] NVARCHAR(MAX) NULL,
    [DespatchDate] DATETIME NULL,
    [InvoiceDate] DATETIME NULL,
    [DeliverByDate] DATETIME NULL,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- The parameters every job reads: the Yes/No list (NumField1 and Value hold YesNoType), the client
-- preference groups and the preference fields that the jobs ask for.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('YESNO', 'N', 'No', 0, '0')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('YESNO', 'Y', 'Yes', 1, '1')
GO
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'ADDRESS', 'Address')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [LastUpdated])
    SELECT 'CLIENT_PREFERENCES_FIELDS', 'DO_NOT_AUTOMATICALLY_GEOCODE', 'Do not geocode addresses when they are saved', [ID], 'YESNO', GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'ADDRESS'
GO
-- Number and date formats by name ([FormatType]), with each language's format string ([Format]).
CREATE TABLE [FormatType] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(100) NOT NULL
)
GO
CREATE TABLE [Format] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FormatTypeID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [FormatString] NVARCHAR(100) NULL
)
GO
-- Record locks (clsRecordLock): one row per record a user holds open for editing; RefTypeID is the
-- RECORD_LOCK_TYPE parameter, ReferenceID (and _2 to _5, ReferenceDate) name the record.
CREATE TABLE [RecordLock] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RefTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ReferenceDate] DATETIME NULL,
    [ReferenceID_2] INT NOT NULL DEFAULT 0,
    [ReferenceID_3] INT NOT NULL DEFAULT 0,
    [ReferenceID_4] INT NOT NULL DEFAULT 0,
    [ReferenceID_5] INT NOT NULL DEFAULT 0,
    [ReferenceCode] NVARCHAR(100) NULL,
    [WhenSet] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [SessionName] NVARCHAR(100) NULL,
    [IsDisconnected] INT NOT NULL DEFAULT 0,
    [DisconnectedDate] DATETIME NULL
)
GO
-- Manufacturing: shifts (clsShift) and work centres (clsWorkCentre) with their preferred shifts
-- (clsWorkCentreShift) and per-language text (clsWorkCentre_ML).
CREATE TABLE [Shift] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Name] NVARCHAR(100) NULL,
    [StartTime] DATETIME NULL,
    [EndTime] DATETIME NULL,
    [BreakMinutes] INT NOT NULL DEFAULT 0,
    [OverallHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ReportingDateAdjust] INT NOT NULL DEFAULT 0,
    [SpanMidnightFlag] INT NOT NULL DEFAULT 0,
    [MondayFlag] INT NOT NULL DEFAULT 0,
    [TuesdayFlag] INT NOT NULL DEFAULT 0,
    [WednesdayFlag] INT NOT NULL DEFAULT 0,
    [ThursdayFlag] INT NOT NULL DEFAULT 0,
    [FridayFlag] INT NOT NULL DEFAULT 0,
    [SaturdayFlag] INT NOT NULL DEFAULT 0,
    [SundayFlag] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [AutoScheduleMinutes] INT NOT NULL DEFAULT 0,
    [DailyOverheadPerc] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MealBreakDuration] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MealBreakAppliesAfter] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MealBreakIsAdded] INT NOT NULL DEFAULT 0,
    [RDOBankDuration] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [RDOBankAppliesAfter] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [RDOBankIsAdded] INT NOT NULL DEFAULT 0,
    [BreakForfeitDuration] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BreakForfeitAppliesAfter] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BreakForfeitIsAdded] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_WorkCentre] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [NoShifts] INT NOT NULL DEFAULT 0,
    [HoursDay] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DirectHour] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OverheadPerc] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OverheadHour] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Offsite] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [PurchaseCategoryID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [MaxKGCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MaxLitreCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ShiftStartQuSetID] INT NOT NULL DEFAULT 0,
    [ShiftFinishQuSetID] INT NOT NULL DEFAULT 0,
    [IntervalQuSetID] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [FinGoodsWhsID] INT NOT NULL DEFAULT 0,
    [ComponentsWhsID] INT NOT NULL DEFAULT 0,
    [OffsetDays] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FinGoodsBinID] INT NOT NULL DEFAULT 0,
    [GroupJobComplete] INT NOT NULL DEFAULT 0,
    [ReportSequence] INT NOT NULL DEFAULT 0,
    [OffsetIsStartDate] INT NOT NULL DEFAULT 0,
    [OffsetStages] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EfficiencyPercent] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsAutoComplete] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_WorkCentre_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WorkCentreID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [MFG_WorkCentreShift] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WorkCentreID] INT NOT NULL,
    [ShiftID] INT NOT NULL,
    [Preference] INT NOT NULL DEFAULT 0,
    [SupervisorID] INT NOT NULL DEFAULT 0,
    [QualityCheckUser] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PrintingFormat] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Report] NVARCHAR(MAX) NULL,
    [SQL_Statement] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [IsModified] INT NOT NULL DEFAULT 0,
    [DoNotRelease] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PrintingFormat_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrintingFormatID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Report] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [PrintingImage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrintingFormatID] INT NOT NULL,
    [ImageID] INT NOT NULL
)
GO
CREATE TABLE [Images] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [ImageContent] VARBINARY(MAX) NULL,
    [Width] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Size] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Filename] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [ReleaseTypeID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL
)
GO
-- Sales orders (clsSalesOrder): the header of each order; its number comes from the AUTO_NUMBER
-- parameter SALES_ORDER.
CREATE TABLE [SalesOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [BackOrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderDate] DATETIME NULL,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [Reference] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerPickupFlag] INT NOT NULL DEFAULT 0,
    [DestinationID] INT NOT NULL DEFAULT 0,
    [DestinationManAddress] INT NOT NULL DEFAULT 0,
    [DestinationName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAddressID] INT NOT NULL DEFAULT 0,
    [DestinationContactName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationTelephoneNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAreaID] INT NOT NULL DEFAULT 0,
    [DeliveryFlag] INT NOT NULL DEFAULT 0,
    [DeliveryDate] DATETIME NULL,
    [DeliveryTimeFrom] DATETIME NULL,
    [DeliveryTimeTo] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [DispatchBinID] INT NOT NULL DEFAULT 0,
    [OperationalStatusID] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderPrinted] INT NOT NULL DEFAULT 0,
    [DespatchDockedPrinted] INT NOT NULL DEFAULT 0,
    [AllowPartialBackorders] INT NOT NULL DEFAULT 0,
    [Operator] NVARCHAR(255) NOT NULL DEFAULT '',
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalSubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ExciseDutyAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsExciseExempt] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NOT NULL DEFAULT '',
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [ConsignmentReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [TaxExemptFlag] INT NOT NULL DEFAULT 0,
    [TaxExempt] NVARCHAR(255) NOT NULL DEFAULT '',
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [CarrierID] INT NOT NULL DEFAULT 0,
    [IsDirectInvoice] INT NOT NULL DEFAULT 0,
    [IsCreditNote] INT NOT NULL DEFAULT 0,
    [QuoteID] INT NOT NULL DEFAULT 0,
    [CreditStock] INT NOT NULL DEFAULT 0,
    [CreditInvoiceID] INT NOT NULL DEFAULT 0,
    [CreditReasonID] INT NOT NULL DEFAULT 0,
    [DespatchDate] DATETIME NULL,
    [InvoiceDate] DATETIME NULL,
    [TaxTypeID] INT NOT NULL DEFAULT 0,
    [DeliveryRequired] INT NOT NULL DEFAULT 0,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [DespatchedByID] INT NOT NULL DEFAULT 0,
    [NumField1] INT NOT NULL DEFAULT 0,
    [NumField2] INT NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NOT NULL DEFAULT '',
    [TextField2] NVARCHAR(255) NOT NULL DEFAULT '',
    [TextField3] NVARCHAR(255) NOT NULL DEFAULT '',
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [BulkPickSlipID] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [TransportModeID] INT NOT NULL DEFAULT 0,
    [TotalCartons] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsImported] INT NOT NULL DEFAULT 0,
    [OrderTypeID] INT NOT NULL DEFAULT 0,
    [MFGWarehouseID] INT NOT NULL DEFAULT 0,
    [ProFormaInvoiceID] INT NOT NULL DEFAULT 0,
    [ExportedDate] DATETIME NULL,
    [OrderChangedDate] DATETIME NULL,
    [MaxNumberUsed] INT NOT NULL DEFAULT 0,
    [OrderSourceID] INT NOT NULL DEFAULT 0,
    [IncotermID] INT NOT NULL DEFAULT 0,
    [ReceiverPort] NVARCHAR(255) NOT NULL DEFAULT '',
    [WeighbridgeDocket] NVARCHAR(255) NOT NULL DEFAULT '',
    [IndentPurchaseOrderID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [AllowReceiptByCarton] INT NOT NULL DEFAULT 0,
    [ActualDespatchDate] DATETIME NULL,
    [StockReOrderID] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- The GL calendar: one row a period of a GL year, with an open/closed status (a GL_PERIOD_STATUS
-- Param ID) for the ledger as a whole and for each subledger; [FMS_GL_Calendar_ML] holds its names
-- by language.
CREATE TABLE [FMS_GL_Calendar] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [YearID] INT NOT NULL DEFAULT 0,
    [GLPeriod] NVARCHAR(20) NULL,
    [PeriodStartDate] DATETIME NULL,
    [PeriodEndDate] DATETIME NULL,
    [PeriodName] NVARCHAR(100) NULL,
    [PeriodShortName] NVARCHAR(50) NULL,
    [PeriodStatusID] INT NOT NULL DEFAULT 0,
    [DebtorsReceiptsStatusID] INT NOT NULL DEFAULT 0,
    [DebtorsInvoicingStatusID] INT NOT NULL DEFAULT 0,
    [CreditorsInvoicesStatusID] INT NOT NULL DEFAULT 0,
    [CreditorsPaymentsStatusID] INT NOT NULL DEFAULT 0,
    [CreditorStatusID] INT NOT NULL DEFAULT 0,
    [DebtorStatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_GL_Calendar_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FMS_GL_CalendarID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [PeriodName] NVARCHAR(100) NULL,
    [PeriodShortName] NVARCHAR(50) NULL
)
GO
CREATE TABLE [Prospect] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProspectNo] NVARCHAR(50) NULL,
    [ProspectName] NVARCHAR(255) NULL,
    [PostalAddressID] INT NOT NULL DEFAULT 0,
    [PostalBranchID] INT NOT NULL DEFAULT 0,
    [PostalContactPerson] NVARCHAR(255) NULL,
    [OperationalAddressID] INT NOT NULL DEFAULT 0,
    [OperationalBranchID] INT NOT NULL DEFAULT 0,
    [OperationalContactPerson] NVARCHAR(255) NULL,
    [OperationalSame] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(4000) NULL,
    [CustomerGroupID] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [SalesGroupID] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [Priority] INT NULL,
    [EstimatedSaleValue] DECIMAL(18,4) NULL,
    [EstimatedSaleDate] DATETIME NULL,
    [ConfidenceOfSale] INT NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [LastUpdated] DATETIME NULL,
    [CreatedByUserID] INT NULL,
    [DebtorID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [Prospect_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProspectID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [ProspectNo] NVARCHAR(50) NULL,
    [ProspectName] NVARCHAR(255) NULL,
    [PostalContactPerson] NVARCHAR(255) NULL,
    [OperationalContactPerson] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(4000) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL
)
GO
CREATE TABLE [Telephone] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TelephoneTypeID] INT NULL,
    [ReferenceID] INT NOT NULL,
    [ReferenceType] INT NOT NULL,
    [TelephoneNo] NVARCHAR(50) NULL,
    [IsDefault] INT NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [Email] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EmailTypeID] INT NULL,
    [ReferenceID] INT NOT NULL,
    [ReferenceType] INT NOT NULL,
    [EmailAddress] NVARCHAR(255) NULL,
    [IsDefault] INT NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [Branch] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Name] NVARCHAR(255) NULL,
    [ContactPerson] NVARCHAR(100) NULL,
    [AddressID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL
)
GO
CREATE TABLE [Branch_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BranchID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(50) NULL,
    [Name] NVARCHAR(255) NULL,
    [ContactPerson] NVARCHAR(100) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL
)
GO
-- Debtors (customers): one row a debtor, its text by language in [Debtor_ML].
CREATE TABLE [Debtor] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorNo] NVARCHAR(255) NULL,
    [DebtorName] NVARCHAR(255) NULL,
    [PostalAddressID] INT NOT NULL DEFAULT 0,
    [PostalBranchID] INT NOT NULL DEFAULT 0,
    [PostalContactPerson] NVARCHAR(255) NULL,
    [OperationalAddressID] INT NOT NULL DEFAULT 0,
    [OperationalBranchID] INT NOT NULL DEFAULT 0,
    [OperationalContactPerson] NVARCHAR(255) NULL,
    [OperationalSame] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [TermsID] INT NOT NULL DEFAULT 0,
    [CreditTypeID] INT NOT NULL DEFAULT 0,
    [CreditLimit] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GroupCreditLimit] INT NOT NULL DEFAULT 0,
    [AccountStatusID] INT NOT NULL DEFAULT 0,
    [CreditorAppicationlOnFile] INT NOT NULL DEFAULT 0,
    [TaxExemptFlag] INT NOT NULL DEFAULT 0,
    [TaxExempt] NVARCHAR(255) NULL,
    [SalesDiscountPercentage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SettlementDiscountPercentage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsParent] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [CreditCheck] INT NOT NULL DEFAULT 0,
    [PricingCodeID] INT NOT NULL DEFAULT 0,
    [ProofOfDelivery] INT NOT NULL DEFAULT 0,
    [MinimumOrderValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OrderNoRequired] INT NOT NULL DEFAULT 0,
    [Partial_BackOrder] INT NOT NULL DEFAULT 0,
    [InvoiceTypeID] INT NOT NULL DEFAULT 0,
    [PrintInvoice] INT NOT NULL DEFAULT 0,
    [InvoiceMethodID] INT NOT NULL DEFAULT 0,
    [PaymentDetailID] INT NOT NULL DEFAULT 0,
    [StatementPrint] INT NOT NULL DEFAULT 0,
    [SalesGroupID] INT NOT NULL DEFAULT 0,
    [SalesManID] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [CustomGroupID] INT NOT NULL DEFAULT 0,
    [DateOpened] DATETIME NULL,
    [DateClosed] DATETIME NULL,
    [DateReceivership] DATETIME NULL,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [ABN] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [CurrentBalance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [InsuranceFlag] INT NOT NULL DEFAULT 0,
    [InsuranceChargeType] INT NOT NULL DEFAULT 0,
    [ApplyDGRateFlag] INT NOT NULL DEFAULT 0,
    [ApplyDGRateChargeType] INT NOT NULL DEFAULT 0,
    [DebtorPricingMethod] INT NOT NULL DEFAULT 0,
    [CostCentreID] INT NOT NULL DEFAULT 0,
    [DefaultBank] NVARCHAR(255) NULL,
    [DefaultBSB] NVARCHAR(255) NULL,
    [TaxTypeID] INT NOT NULL DEFAULT 0,
    [FranchiseID] INT NOT NULL DEFAULT 0,
    [DaysLateAllowed] INT NOT NULL DEFAULT 0,
    [DaysEarlyAllowed] INT NOT NULL DEFAULT 0,
    [PercUnderAllowed] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PercOverAllowed] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CN_Line_CubicMandatory] INT NOT NULL DEFAULT 0,
    [CN_Line_WeightMandatory] INT NOT NULL DEFAULT 0,
    [AutoPrintEDIConsignment] INT NOT NULL DEFAULT 0,
    [AttachConnoteListToInvoiceEmail] INT NOT NULL DEFAULT 0,
    [OverseasDebtor] INT NOT NULL DEFAULT 0,
    [InvoiceIntervalID] INT NOT NULL DEFAULT 0,
    [ConsignmentPricingMethod] INT NOT NULL DEFAULT 0,
    [WeightBasicChargeMethod] INT NOT NULL DEFAULT 0,
    [CompBranch] NVARCHAR(255) NULL,
    [Logo] VARBINARY(MAX) NULL,
    [UseLogoOnDespatchDoc] INT NOT NULL DEFAULT 0,
    [DespatchCopyNames] NVARCHAR(255) NULL,
    [OverrideDefaultDespatchCopyNames] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [AltCustomerGroupID] INT NOT NULL DEFAULT 0,
    [AutoPrintConsignment] INT NOT NULL DEFAULT 0,
    [ConsignPrinterName] NVARCHAR(255) NULL,
    [AutoPrintConsignLabel] INT NOT NULL DEFAULT 0,
    [LabelPrinterName] NVARCHAR(255) NULL,
    [ItemCommodityID] INT NOT NULL DEFAULT 0,
    [PalletCommodityID] INT NOT NULL DEFAULT 0,
    [UseLogoDangerousGoodsDoc] INT NOT NULL DEFAULT 0,
    [CustomMessageDG] NVARCHAR(255) NULL,
    [UseCustomMessageDG] INT NOT NULL DEFAULT 0,
    [FixedPricingDate] DATETIME NULL,
    [DeliverySequenceInRun] INT NOT NULL DEFAULT 0,
    [DocumentCopies] INT NOT NULL DEFAULT 0,
    [StockReturnOnHold] INT NOT NULL DEFAULT 0,
    [TradingName] NVARCHAR(255) NULL,
    [DelivDocPrintPickFees] INT NOT NULL DEFAULT 0,
    [DelivDocPrintFreightCharges] INT NOT NULL DEFAULT 0,
    [DelivDocPrintProductSell] INT NOT NULL DEFAULT 0,
    [MinShelfLifePerc] INT NOT NULL DEFAULT 0,
    [ConsignBarcodeFmtID] INT NOT NULL DEFAULT 0,
    [PromptAddConsignments] INT NOT NULL DEFAULT 0,
    [ShowSKUInInvoiceAttachment] INT NOT NULL DEFAULT 0,
    [WMSInvoicePrintingFormatID] INT NOT NULL DEFAULT 0,
    [WMSInvoiceEmailFormatID] INT NOT NULL DEFAULT 0,
    [ConsignmentPickupOptionID] INT NOT NULL DEFAULT 0,
    [AttachInvoiceSummary] INT NOT NULL DEFAULT 0,
    [StatementOutstandingInvOnly] INT NOT NULL DEFAULT 0,
    [InvoiceParent] INT NOT NULL DEFAULT 0,
    [FreeStorageDays] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [Debtor_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [DebtorNo] NVARCHAR(255) NULL,
    [DebtorName] NVARCHAR(255) NULL,
    [PostalContactPerson] NVARCHAR(255) NULL,
    [OperationalContactPerson] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [TaxExempt] NVARCHAR(255) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [CompBranch] NVARCHAR(255) NULL
)
GO
-- A debtor's GL accounts by location.
CREATE TABLE [DebtorGLAccount] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorID] INT NOT NULL,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0
)
GO
-- Transport (TMS): depots' text by language.
CREATE TABLE [TMS_Depot_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DepotID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(100) NULL,
    [Name] NVARCHAR(255) NULL,
    [ContactPerson] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TaskSchedule] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ScheduleName] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Enabled] INT NOT NULL DEFAULT 0,
    [AutoSchedule] INT NOT NULL DEFAULT 0,
    [TaskID] INT NOT NULL DEFAULT 0,
    [TaskType] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [SchedulerInstance] INT NOT NULL DEFAULT 0,
    [ScheduleStart] DATETIME NULL,
    [ScheduleEnd] DATETIME NULL,
    [ScheduleType] INT NOT NULL DEFAULT 0,
    [Seconds] INT NOT NULL DEFAULT 0,
    [ExcludeWeekends] INT NOT NULL DEFAULT 0,
    [WeekendType] INT NOT NULL DEFAULT 0,
    [RunLastFirstDOM] INT NOT NULL DEFAULT 0,
    [PrevFollMonth] INT NOT NULL DEFAULT 0,
    [ScheduleStartTime] DATETIME NULL,
    [ScheduleEndTime] DATETIME NULL,
    [RunNow] INT NOT NULL DEFAULT 0,
    [MaxRunTimeSeconds] INT NOT NULL DEFAULT 0,
    [AbortNow] INT NOT NULL DEFAULT 0,
    [MaxInstances] INT NOT NULL DEFAULT 1,
    [DateLastRun] DATETIME NULL,
    [DateLastRunCompleted] DATETIME NULL,
    [DateLastRunSkipped] DATETIME NULL,
    [RunNowRequested] DATETIME NULL
)
GO
CREATE TABLE [TaskScheduleDayTime] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TaskScheduleID] INT NOT NULL,
    [SchedDay] INT NOT NULL DEFAULT 0,
    [DayOfWeek] INT NOT NULL DEFAULT 0,
    [TimeFrom] NVARCHAR(10) NULL,
    [TimeTo] NVARCHAR(10) NULL,
    [ShortMonthDayActionID] INT NOT NULL DEFAULT 0,
    [WeekendActionID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TaskScheduleConfig] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TaskScheduleID] INT NOT NULL DEFAULT 0,
    [TaskID] INT NOT NULL DEFAULT 0,
    [TaskConfigID] INT NOT NULL DEFAULT 0,
    [ConfigValue] NVARCHAR(4000) NULL,
    [Template] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TaskScheduleGroups] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TaskScheduleID] INT NOT NULL,
    [ScheduledTaskGroupID] INT NOT NULL
)
GO
-- Creditors (suppliers): one row a creditor, its text by language in [Creditor_ML].
CREATE TABLE [Creditor] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [PostalAddressID] INT NOT NULL DEFAULT 0,
    [PostalBranchID] INT NOT NULL DEFAULT 0,
    [PostalContactPerson] NVARCHAR(255) NULL,
    [OperationalAddressID] INT NOT NULL DEFAULT 0,
    [OperationalBranchID] INT NOT NULL DEFAULT 0,
    [OperationalContactPerson] NVARCHAR(255) NULL,
    [OperationalSame] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [TermsID] INT NOT NULL DEFAULT 0,
    [CreditorGroupID] INT NOT NULL DEFAULT 0,
    [CreditorTypeID] INT NOT NULL DEFAULT 0,
    [CreditLimit] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [AccountStatusID] INT NOT NULL DEFAULT 0,
    [SalesDiscountPercentage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SettlementDiscountPercentage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsParent] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [PaymentTypeID] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [TaxTypeID] INT NOT NULL DEFAULT 0,
    [ABN] NVARCHAR(255) NULL,
    [IsOverseasCreditor] INT NOT NULL DEFAULT 0,
    [DateOpened] DATETIME NULL,
    [DateClosed] DATETIME NULL,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [BankName] NVARCHAR(255) NULL,
    [BSB] NVARCHAR(255) NULL,
    [AccountNo] NVARCHAR(255) NULL,
    [AccountName] NVARCHAR(255) NULL,
    [LodgementReference] NVARCHAR(255) NULL,
    [CurrentBalance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [HourlyRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsMerchant] INT NOT NULL DEFAULT 0,
    [IsSundry] INT NOT NULL DEFAULT 0,
    [DaysLateAllowed] INT NOT NULL DEFAULT 0,
    [DaysEarlyAllowed] INT NOT NULL DEFAULT 0,
    [PercUnderAllowed] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PercOverAllowed] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CompBranch] NVARCHAR(255) NULL,
    [GSTExempt] INT NOT NULL DEFAULT 0,
    [DefaultPurchaseCategoryID] INT NOT NULL DEFAULT 0,
    [TradingName] NVARCHAR(255) NULL
)
GO
CREATE TABLE [Creditor_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [PostalContactPerson] NVARCHAR(255) NULL,
    [OperationalContactPerson] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [CompBranch] NVARCHAR(255) NULL
)
GO
-- A creditor's GL accounts by location.
CREATE TABLE [CreditorGLAccount] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorID] INT NOT NULL,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0
)
GO
-- WMS: bin locations of a warehouse, in areas ([WMS_WHArea]; a warehouse's default area has AreaCode DEFAULT).
CREATE TABLE [WMS_BinLocation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [BinClassID] INT NOT NULL DEFAULT 0,
    [BinTypeID] INT NOT NULL DEFAULT 0,
    [Aisle] INT NOT NULL DEFAULT 0,
    [Bay] INT NOT NULL DEFAULT 0,
    [Height] INT NOT NULL DEFAULT 0,
    [WHAreaID] INT NOT NULL DEFAULT 0,
    [AccessRatingID] INT NOT NULL DEFAULT 0,
    [TemperatureZoneID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [RMS_CarriageID] INT NOT NULL DEFAULT 0,
    [PickSequenceNo] INT NOT NULL DEFAULT 0,
    [StorageType] INT NOT NULL DEFAULT 0,
    [PickfaceFlag] INT NOT NULL DEFAULT 0,
    [Length] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [HeightDim] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [VolumeUse] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WeightUse] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [QuantityUse] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [WMS_BinLocation_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WMS_BinLocationID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [WMS_WHArea] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [AreaCode] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [TemperatureZoneID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [LastUpdated] DATETIME NULL
)
GO
-- Transport (TMS): consignments (one row a consignment note).
CREATE TABLE [TMS_Consignment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Consignment_Number] NVARCHAR(255) NULL,
    [Consignment_Reference] NVARCHAR(255) NULL,
    [Consignment_Date] DATETIME NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NULL,
    [SenderID] INT NOT NULL DEFAULT 0,
    [SenderAddressID] INT NOT NULL DEFAULT 0,
    [SenderManAddress] INT NOT NULL DEFAULT 0,
    [SenderName] NVARCHAR(255) NULL,
    [SenderContactName] NVARCHAR(255) NULL,
    [SenderTelephoneNo] NVARCHAR(255) NULL,
    [SenderAreaID] INT NOT NULL DEFAULT 0,
    [PickupFlag] INT NOT NULL DEFAULT 0,
    [PickupDate] DATETIME NULL,
    [PickupTimeFrom] DATETIME NULL,
    [PickupTimeTo] DATETIME NULL,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverManAddress] INT NOT NULL DEFAULT 0,
    [ReceiverName] NVARCHAR(255) NULL,
    [ReceiverContactName] NVARCHAR(255) NULL,
    [ReceiverTelephoneNo] NVARCHAR(255) NULL,
    [ReceiverAreaID] INT NOT NULL DEFAULT 0,
    [DeliveryFlag] INT NOT NULL DEFAULT 0,
    [DeliveryDate] DATETIME NULL,
    [DeliveryTimeFrom] DATETIME NULL,
    [DeliveryTimeTo] DATETIME NULL,
    [ActualDeliveryDate] DATETIME NULL,
    [ActualDeliveryTime] DATETIME NULL,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [PhysicalStatusID] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(255) NULL,
    [FreightTypeID] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [PODRequiredFlag] INT NOT NULL DEFAULT 0,
    [TransportModeID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGSubClassID] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber] NVARCHAR(255) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [DGPAckGroupID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OrgSubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OverrideSubTotal] INT NOT NULL DEFAULT 0,
    [ExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Note] NVARCHAR(255) NULL,
    [Forwarding_PreforwarderID] INT NOT NULL DEFAULT 0,
    [Forwarding_OnforwarderID] INT NOT NULL DEFAULT 0,
    [Forwarding_PreforwardingReference] NVARCHAR(255) NULL,
    [Forwarding_OnforwardingReference] NVARCHAR(255) NULL,
    [PricingDetail] NVARCHAR(255) NULL,
    [InsurerOfGoods] NVARCHAR(255) NULL,
    [InsuredValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [AutoPickup] INT NOT NULL DEFAULT 0,
    [AutoDelivery] INT NOT NULL DEFAULT 0,
    [CubicWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CubicOnForwardWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeOnForwardWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CustomerManAddress] INT NOT NULL DEFAULT 0,
    [CustomerAddress] NVARCHAR(255) NULL,
    [CustomerContactName] NVARCHAR(255) NULL,
    [CustomerName] NVARCHAR(255) NULL,
    [CNQuoteID] INT NOT NULL DEFAULT 0,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [ConsignImported] INT NOT NULL DEFAULT 0,
    [WebUserID] INT NOT NULL DEFAULT 0,
    [ContainerID] INT NOT NULL DEFAULT 0,
    [SealNo] NVARCHAR(255) NULL,
    [PrintDate] DATETIME NULL,
    [PrintCount] INT NOT NULL DEFAULT 0,
    [ExtraChargeCalcDescription] NVARCHAR(MAX) NULL,
    [ExtraChargesPricedOK] INT NOT NULL DEFAULT 0,
    [ConsignmentCalcDescription] NVARCHAR(MAX) NULL,
    [PricedOK] INT NOT NULL DEFAULT 0,
    [BookInFlag] INT NOT NULL DEFAULT 0,
    [ZeroCostConsignment] INT NOT NULL DEFAULT 0,
    [IsConsolidatedChild] INT NOT NULL DEFAULT 0,
    [IsConsolidatedParent] INT NOT NULL DEFAULT 0,
    [ConsolidatedParentID] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [IsDamaged] INT NOT NULL DEFAULT 0,
    [IsShort] INT NOT NULL DEFAULT 0,
    [IsLate] INT NOT NULL DEFAULT 0,
    [ReturnRequestID] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [IsSpecialRequirements] INT NOT NULL DEFAULT 0,
    [PickupDepotID] INT NOT NULL DEFAULT 0,
    [DeliveryDepotID] INT NOT NULL DEFAULT 0,
    [Job_Reference] NVARCHAR(255) NULL,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [EDIResponseRequired] INT NOT NULL DEFAULT 0,
    [TransitDays] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsOversizeLoad] INT NOT NULL DEFAULT 0,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [IsHandUnload] INT NOT NULL DEFAULT 0,
    [IsTailLift] INT NOT NULL DEFAULT 0,
    [IsPhoneCall] INT NOT NULL DEFAULT 0,
    [IsChepTransfer] INT NOT NULL DEFAULT 0,
    [IsTimeslot] INT NOT NULL DEFAULT 0,
    [IsPickupBooking] INT NOT NULL DEFAULT 0,
    [LoadInterfaced] INT NOT NULL DEFAULT 0,
    [LoadInterfacedDate] DATETIME NULL,
    [PalletPickUpForConsignmentID] INT NOT NULL DEFAULT 0,
    [RequiresPreDelivery] INT NOT NULL DEFAULT 0,
    [PreDeliveryCompleted] INT NOT NULL DEFAULT 0,
    [PreDeliveryBookinDate] DATETIME NULL,
    [PreDeliveryRejected] INT NOT NULL DEFAULT 0,
    [DirectDeliveryFlag] INT NOT NULL DEFAULT 0,
    [TotalCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PickupArrivedDate] DATETIME NULL,
    [PickupArrivedUserID] INT NOT NULL DEFAULT 0,
    [ConsignmentPickupOptionID] INT NOT NULL DEFAULT 0,
    [ActualPickupDate] DATETIME NULL,
    [TotalWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalItems] INT NOT NULL DEFAULT 0,
    [TotalCostWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ContainerPickupSenderID] INT NOT NULL DEFAULT 0,
    [ContainerPickupDirectFlag] INT NOT NULL DEFAULT 0,
    [ContainerDropOffReceiverID] INT NOT NULL DEFAULT 0,
    [ContainerDropOffDirectFlag] INT NOT NULL DEFAULT 0,
    [SenderResidentialFlag] INT NOT NULL DEFAULT 0,
    [ReceiverResidentialFlag] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [LabelPrintCount] INT NOT NULL DEFAULT 0,
    [DestinationDeliveredDate] DATETIME NULL,
    [PickupAttempts] INT NOT NULL DEFAULT 0,
    [PODID] INT NOT NULL DEFAULT 0,
    [PODImageFilename] NVARCHAR(255) NULL
)
GO
CREATE TABLE [DocumentTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GroupID] INT NOT NULL DEFAULT 0,
    [CRMCategoryID] INT NOT NULL DEFAULT 0,
    [CRMNoteID] INT NOT NULL DEFAULT 0,
    [Template_Code] NVARCHAR(50) NULL,
    [Template_Name] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [Template_Detail] NVARCHAR(MAX) NULL,
    [Subject] NVARCHAR(255) NULL,
    [Sender] NVARCHAR(255) NULL,
    [ReceiverEmailTypeID] INT NOT NULL DEFAULT 0,
    [SendAsOneEmail] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [EmailTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TemplateName] NVARCHAR(255) NULL,
    [TemplateForID] INT NOT NULL DEFAULT 0,
    [Sender] NVARCHAR(255) NULL,
    [ReceiverEmailTypeID] INT NOT NULL DEFAULT 0,
    [SenderEmailTypeID] INT NOT NULL DEFAULT 0,
    [CCEmail] NVARCHAR(MAX) NULL,
    [BCCEmail] NVARCHAR(MAX) NULL,
    [ReplyTo] NVARCHAR(255) NULL,
    [Subject] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Note] NVARCHAR(MAX) NULL,
    [CreateByID] INT NOT NULL DEFAULT 0,
    [CreateDate] DATETIME NULL,
    [Filename] NVARCHAR(255) NULL,
    [DefaultPath] NVARCHAR(255) NULL,
    [ShowSaveAsFlag] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [TemplateUserID] INT NOT NULL DEFAULT 0,
    [UseSender] INT NOT NULL DEFAULT 0,
    [UseSenderCC] INT NOT NULL DEFAULT 0,
    [UseSenderBCC] INT NOT NULL DEFAULT 0,
    [SendAsOneEmail] INT NOT NULL DEFAULT 0
)
GO
-- WMS: a principal is a customer (CustomerID, a [Debtor]) whose stock the warehouses hold.
CREATE TABLE [WMS_Principal] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Active] INT NOT NULL DEFAULT 1,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [RFBarcodeFlag] INT NOT NULL DEFAULT 0,
    [FreeStorageDays] INT NOT NULL DEFAULT 0,
    [AllowPickSlipWithoutStock] INT NOT NULL DEFAULT 0,
    [StorageCalcMethodID] INT NOT NULL DEFAULT 0,
    [RequireSecurity] INT NOT NULL DEFAULT 0,
    [UseCycleCounting] INT NOT NULL DEFAULT 0,
    [CycleCountLength] INT NOT NULL DEFAULT 0,
    [DespatchDocketFormatID] INT NOT NULL DEFAULT 0,
    [BinScanPickFlag] INT NOT NULL DEFAULT 0,
    [BinScanReceiptFlag] INT NOT NULL DEFAULT 0,
    [BinScanMovementFlag] INT NOT NULL DEFAULT 0,
    [WarnBinNotEmpty] INT NOT NULL DEFAULT 0,
    [AllowCreateProduct] INT NOT NULL DEFAULT 0,
    [HoldPickupInvoicesUntilDeliveryFlag] INT NOT NULL DEFAULT 0,
    [PromptForShippingDetails] INT NOT NULL DEFAULT 0,
    [ChargeReceiverForStorage] INT NOT NULL DEFAULT 0,
    [DontPrintDeliveryDocket] INT NOT NULL DEFAULT 0,
    [ExcludeFromStorageCharges] INT NOT NULL DEFAULT 0,
    [AutoEmailDespatchDocket] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [RMS_Reservations] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RecordID] INT NOT NULL,
    [FromDate] DATETIME NULL,
    [ToDate] DATETIME NULL,
    [ReservedByID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [Created] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [ParentResID] INT NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverManAddress] INT NOT NULL DEFAULT 1,
    [ReceiverName] NVARCHAR(255) NULL,
    [ReceiverContactName] NVARCHAR(255) NULL,
    [ReceiverTelephoneNo] NVARCHAR(50) NULL,
    [ReceiverAreaID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [RMS_Transactions] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RecordID] INT NOT NULL,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [TransactionDate] DATETIME NULL,
    [TransactionType] INT NOT NULL,
    [TransactionUserID] INT NOT NULL DEFAULT 0,
    [SignoutUserID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0
)
GO
-- Purchase requests (clsPurchaseRequest): a header numbered by the AUTO_NUMBER parameter
-- PURCHASE_REQUEST, and its lines.
CREATE TABLE [PurchaseRequest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RequestNo] NVARCHAR(50) NULL,
    [RequestTypeID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(100) NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ReceiverManFlag] INT NOT NULL DEFAULT 0,
    [ReceiverName] NVARCHAR(100) NULL,
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverContact] NVARCHAR(100) NULL,
    [ReceiverTelephone] NVARCHAR(50) NULL,
    [RequiredDate] DATETIME NULL,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [EmergencyFlag] INT NOT NULL DEFAULT 0,
    [EmergencyReasonID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [RequestNotes] NVARCHAR(1000) NULL,
    [RequestDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [ApprovedByID] INT NOT NULL DEFAULT 0,
    [ApprovedDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [PurchaseRequestLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LineNumber] NVARCHAR(20) NULL,
    [PurchaseRequestID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NULL,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [QtyRequested] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SOHQtyRequested] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [QtyApproved] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SOHQtyApproved] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [RequiredDate] DATETIME NULL,
    [ApprovedDate] DATETIME NULL,
    [ApprovedByID] INT NOT NULL DEFAULT 0,
    [LineStatusID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LineExtendedCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(1000) NULL
)
GO
CREATE TABLE [TMS_ConsignmentLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NULL,
    [Reference] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [CommodityID] INT NOT NULL DEFAULT 0,
    [Items] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Pallets] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PalletTypeID] INT NOT NULL DEFAULT 0,
    [PalletSpaces] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Length] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Cubic] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CubicWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargingMethodID] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeFixedAmt] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MinChargeAmt] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [LineTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NULL,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGSubClassID] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber] NVARCHAR(255) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [DGPackGroupID] INT NOT NULL DEFAULT 0,
    [DGPackTypeDesc] NVARCHAR(255) NULL,
    [DGNumberOfPacks] INT NOT NULL DEFAULT 0,
    [DGQty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DG_UOMID] INT NOT NULL DEFAULT 0,
    [FreightTypeID] INT NOT NULL DEFAULT 0,
    [DGFreightFlag] INT NOT NULL DEFAULT 0,
    [DGWeightValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DGWeightType] NVARCHAR(255) NULL,
    [CommodityDetailDesc] NVARCHAR(MAX) NULL,
    [CalcDescription] NVARCHAR(MAX) NULL,
    [PricedOK] INT NOT NULL DEFAULT 0,
    [ConsignmentChildID] INT NOT NULL DEFAULT 0,
    [StartAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EndAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Density] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ProdAltUOMID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [CustomerOrderLineID] INT NOT NULL DEFAULT 0,
    [StockOrderLineID] INT NOT NULL DEFAULT 0,
    [UnitQty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [CostWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ManualPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UseManualPrice] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_CNItemLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentLineID] INT NOT NULL DEFAULT 0,
    [ItemNo] INT NOT NULL DEFAULT 0,
    [Items] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Pallets] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PalletSpaces] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Cubic] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DGWeightValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Barcode] NVARCHAR(255) NULL,
    [LastScanDate] DATETIME NULL,
    [CustomerOrderLineID] INT NOT NULL DEFAULT 0,
    [StockOrderLineID] INT NOT NULL DEFAULT 0,
    [Barcode2D] NVARCHAR(255) NULL,
    [ArticleNumber] NVARCHAR(255) NULL,
    [PODID] INT NOT NULL DEFAULT 0,
    [ChildCNItemLineID] INT NOT NULL DEFAULT 0,
    [BarcodeImage] VARBINARY(MAX) NULL,
    [LabelVerified] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentPlanning] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LocationReferenceTypeID] INT NOT NULL DEFAULT 0,
    [LocationReferenceID] INT NOT NULL DEFAULT 0,
    [InProposedFlag] INT NOT NULL DEFAULT 0,
    [OutProposedFlag] INT NOT NULL DEFAULT 0,
    [InActualFlag] INT NOT NULL DEFAULT 0,
    [OutActualFlag] INT NOT NULL DEFAULT 0,
    [LastMovementDate] DATETIME NULL,
    [CNItemLineID] INT NOT NULL DEFAULT 0,
    [ActualArrivalTime] DATETIME NULL,
    [RemovedFromActiveManifestFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [CNItemLineID] INT NOT NULL DEFAULT 0,
    [LineStatusID] INT NOT NULL DEFAULT 0,
    [OrderPosition] INT NOT NULL DEFAULT 0,
    [ManifestActivityID] INT NOT NULL DEFAULT 0,
    [LocalManifestCalculationMethodID] INT NOT NULL DEFAULT 0,
    [GPSStatusID] INT NOT NULL DEFAULT 0,
    [ManifestType] INT NOT NULL DEFAULT 0,
    [ManifestFleetID] INT NOT NULL DEFAULT 0,
    [ActualArrivalTime] DATETIME NULL,
    [PrevPlanningID] INT NOT NULL DEFAULT 0,
    [NextPlanningID] INT NOT NULL DEFAULT 0,
    [LastMovementDate] DATETIME NULL,
    [SMSStatusID] INT NOT NULL DEFAULT 0
)
GO
-- The e-mail queue (clsEmailLog): a header numbered by the AUTO_NUMBER parameter EMAIL_LOG_HEADER,
-- one line per document to mail; SMSLog rows are copied from it for types with an SMS template.
CREATE TABLE [EmailLogHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RunningNo] NVARCHAR(50) NULL,
    [RunningTypeID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [CreateByID] INT NOT NULL DEFAULT 0,
    [CreateDate] DATETIME NULL,
    [Note] NVARCHAR(MAX) NULL,
    [EmailMessage] NVARCHAR(MAX) NULL,
    [EmailAndExportType] INT NULL
)
GO
CREATE TABLE [EmailLogLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [HeaderID] INT NOT NULL DEFAULT 0,
    [Subject] NVARCHAR(255) NULL,
    [Sender] NVARCHAR(255) NULL,
    [Receiver] NVARCHAR(MAX) NULL,
    [CC] NVARCHAR(MAX) NULL,
    [BCC] NVARCHAR(MAX) NULL,
    [ReplyTo] NVARCHAR(255) NULL,
    [RefID] INT NOT NULL DEFAULT 0,
    [RefNo] NVARCHAR(255) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [Emailbody] NVARCHAR(MAX) NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField3] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [GroupID] INT NOT NULL DEFAULT 0,
    [GroupStatusID] INT NOT NULL DEFAULT 0,
    [ScheduleTime] DATETIME NULL,
    [SendAsOneEmail] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SMSTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TemplateForID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [TemplateName] NVARCHAR(255) NULL,
    [Message] NVARCHAR(MAX) NULL,
    [ReceiverTelephoneTypeID] INT NOT NULL DEFAULT 0,
    [SMSSetupID] INT NOT NULL DEFAULT 0,
    [Note] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [CreateByID] INT NOT NULL DEFAULT 0,
    [CreateDate] DATETIME NULL
)
GO
CREATE TABLE [SMSLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DocumentTypeID] INT NOT NULL DEFAULT 0,
    [DocumentID] INT NOT NULL DEFAULT 0,
    [DocumentNo] NVARCHAR(255) NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [CreateByID] INT NOT NULL DEFAULT 0,
    [CreateDate] DATETIME NULL,
    [DocumentID_2] INT NOT NULL DEFAULT 0,
    [Message] NVARCHAR(MAX) NULL,
    [ErrorMessage] NVARCHAR(MAX) NULL
)
GO
-- GL journals: a header (numbered by the AUTO_NUMBER parameters PRE_JOURNAL for its folio and
-- JOURNAL for its number), its lines, and the GL distributions the lines make.
CREATE TABLE [FMS_JournalHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JournalNo] NVARCHAR(50) NULL,
    [FolioNo] NVARCHAR(50) NULL,
    [JournalTypeID] INT NOT NULL DEFAULT 0,
    [JournalReference] NVARCHAR(255) NULL,
    [ReverseJournalReferenceID] INT NOT NULL DEFAULT 0,
    [JournalDescription] NVARCHAR(255) NULL,
    [ReviewProcessStatusID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GL_PeriodID] INT NOT NULL DEFAULT 0,
    [JournalDate] DATETIME NULL,
    [CreatedDate] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [ApprovedDate] DATETIME NULL,
    [ApprovedByID] INT NOT NULL DEFAULT 0,
    [PostedDate] DATETIME NULL,
    [PostedByID] INT NOT NULL DEFAULT 0,
    [BatchNo] NVARCHAR(50) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [IsBankRec] INT NOT NULL DEFAULT 0,
    [LastUpdateDate] DATETIME NULL,
    [LastUpdateByID] INT NOT NULL DEFAULT 0,
    [SalePurchaseFlag] INT NOT NULL DEFAULT 0,
    [TaxInclusiveFlag] INT NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxOverrideFlag] INT NOT NULL DEFAULT 0,
    [DocumentPeriodID] INT NOT NULL DEFAULT 0,
    [ForwardDatedDocsFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_JournalDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JournalHeaderID] INT NOT NULL,
    [JournalLineNo] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [IsReconciled] INT NOT NULL DEFAULT 0,
    [ParentJournalID] INT NOT NULL DEFAULT 0,
    [EnteredAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BASCategoryID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_DistributionDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DocumentRefID] INT NOT NULL DEFAULT 0,
    [DocumentTypeID] INT NOT NULL DEFAULT 0,
    [DocumentDate] DATETIME NULL,
    [GL_PeriodID] INT NOT NULL DEFAULT 0,
    [JournalHeaderID] INT NOT NULL DEFAULT 0,
    [JournalLineID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [DocumentPeriodID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentExtraCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Priority] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FixedAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NULL,
    [Override] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [AutoPopulated] INT NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] INT NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] INT NOT NULL DEFAULT 0,
    [ConsignmentContainerID] INT NOT NULL DEFAULT 0,
    [ApplyFuelLevy] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentCost] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [QuoteID] INT NOT NULL DEFAULT 0,
    [OnforwardCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OverrideOnforwardCost] INT NOT NULL DEFAULT 0,
    [PreForwardCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OverridePreforwardCost] INT NOT NULL DEFAULT 0,
    [ShippingCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SubContractorCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LinehaulCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ExtraCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Forwarding_OnforwarderID] INT NOT NULL DEFAULT 0,
    [Forwarding_OnforwardingReference] NVARCHAR(255) NULL,
    [ImportOnForwardCost] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentContainer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [CNItemLineID] INT NOT NULL DEFAULT 0,
    [ContainerID] INT NOT NULL DEFAULT 0,
    [PickupOffsiteTypeID] INT NOT NULL DEFAULT 0,
    [ReturnOffsiteTypeID] INT NOT NULL DEFAULT 0,
    [DehireDueDate] DATETIME NULL,
    [DirectDeliveryFlag] INT NOT NULL DEFAULT 0,
    [PickupSenderID] INT NOT NULL DEFAULT 0,
    [PickupDirectFlag] INT NOT NULL DEFAULT 0,
    [DropOffReceiverID] INT NOT NULL DEFAULT 0,
    [DropOffDirectFlag] INT NOT NULL DEFAULT 0
)
GO
-- A product's units of measure: UOMID is a UNIT_OF_MEASURE [Param] row; ConversionQty turns one of
-- the unit into stock on hand units.
CREATE TABLE [ProdAltUOM] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [ConversionQty] DECIMAL(18,6) NOT NULL DEFAULT 1,
    [Length] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Volume] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PrincipalBarcode] NVARCHAR(50) NULL,
    [GTINBarcode] NVARCHAR(50) NULL,
    [SKU] NVARCHAR(50) NULL,
    [ListPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ListPriceDate] DATETIME NULL,
    [Saleable] INT NOT NULL DEFAULT 1,
    [Active] INT NOT NULL DEFAULT 1,
    [CostPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MinFillWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MaxFillWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TargetWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DeclaredWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsAltSalesUOM] INT NOT NULL DEFAULT 0,
    [CommodityID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_SupplierProduct] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [Barcode] NVARCHAR(50) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [CurrentPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CurrentDate] DATETIME NULL,
    [CurCurrencyID] INT NOT NULL DEFAULT 0,
    [PreviousPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PreviousDate] DATETIME NULL,
    [PrevCurrencyID] INT NOT NULL DEFAULT 0,
    [Ranking] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [MinOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OrderMultiple] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductCode] NVARCHAR(255) NULL,
    [ProductDescription] NVARCHAR(255) NULL,
    [LeadTime] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FreightDetails] NVARCHAR(255) NULL,
    [Comments] NVARCHAR(MAX) NULL,
    [TariffCode] NVARCHAR(255) NULL,
    [ImportDutyPct] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PurchaseFreightPct] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ApprovalStatusID] INT NOT NULL DEFAULT 0,
    [ApprovedDate] DATETIME NULL,
    [ReviewDate] DATETIME NULL,
    [ApprovalNotes] NVARCHAR(MAX) NULL,
    [DelivMo] INT NOT NULL DEFAULT 0,
    [DelivTu] INT NOT NULL DEFAULT 0,
    [DelivWe] INT NOT NULL DEFAULT 0,
    [DelivTh] INT NOT NULL DEFAULT 0,
    [DelivFr] INT NOT NULL DEFAULT 0,
    [DelivSa] INT NOT NULL DEFAULT 0,
    [DelivSu] INT NOT NULL DEFAULT 0,
    [DirectDeliveryFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [POSGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [POSGroupScreen] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSScreenID] INT NOT NULL,
    [POSGroupID] INT NOT NULL
)
GO
CREATE TABLE [POSScreen] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [POSTerminalGroupScreen] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSTerminalGroupID] INT NOT NULL,
    [POSScreenID] INT NOT NULL
)
GO
CREATE TABLE [POSTerminalGroupMachine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSTerminalGroupID] INT NOT NULL,
    [MachineName] NVARCHAR(255) NULL,
    [FriendlyName] NVARCHAR(255) NULL,
    [TillID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [POSEmployeeGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [NotLoggedInGroup] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [POSEmployeeGroupEmployee] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSEmployeeGroupID] INT NOT NULL,
    [EmployeeID] INT NOT NULL
)
GO
CREATE TABLE [POSEmployeeGroupFunction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSEmployeeGroupID] INT NOT NULL,
    [ReferenceTypeID] INT NOT NULL,
    [ReferenceID] INT NOT NULL
)
GO
CREATE TABLE [POSAttribute] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceID] INT NOT NULL,
    [ReferenceTypeID] INT NOT NULL,
    [AttributeName] NVARCHAR(255) NULL,
    [AttributeValue] NVARCHAR(4000) NULL,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [POSDataBinding] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceID] INT NOT NULL,
    [ReferenceTypeID] INT NOT NULL,
    [ReferencePropertyName] NVARCHAR(255) NULL,
    [BindingDataSource] NVARCHAR(255) NULL,
    [BindingMember] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [Support_Notes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TxnNo] NVARCHAR(255) NULL,
    [TxnDate] DATETIME NULL,
    [TxnTime] DATETIME NULL,
    [EnteredDate] DATETIME NULL,
    [EstCompDate] DATETIME NULL,
    [CompletedDate] DATETIME NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [AllocatedToID] INT NOT NULL DEFAULT 0,
    [FollowUpByID] INT NOT NULL DEFAULT 0,
    [Contact] NVARCHAR(255) NULL,
    [SupplierContact] NVARCHAR(255) NULL,
    [ReportedBy] NVARCHAR(255) NULL,
    [CustReference] NVARCHAR(255) NULL,
    [ModDescription] NVARCHAR(255) NULL,
    [ModDetailDescription] NVARCHAR(4000) NULL,
    [NoteDescription] NVARCHAR(255) NULL,
    [FollowUpDescription] NVARCHAR(255) NULL,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [PriorityID] INT NOT NULL DEFAULT 0,
    [CodeID] INT NOT NULL DEFAULT 0,
    [Detail] NVARCHAR(4000) NULL,
    [FixDetail] NVARCHAR(4000) NULL,
    [InvoiceDesc] NVARCHAR(255) NULL,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [InvoiceTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [InvoiceDate] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [FinStatusID] INT NOT NULL DEFAULT 0,
    [SpecificationDoc] NVARCHAR(255) NULL,
    [TotalHrs] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeableFlag] INT NOT NULL DEFAULT 0,
    [EmailedToLP] INT NOT NULL DEFAULT 0,
    [ChargeByFlag] INT NOT NULL DEFAULT 0,
    [SingleUnitChargeFlag] INT NOT NULL DEFAULT 0,
    [EffectPeriodSupportFlag] INT NOT NULL DEFAULT 0,
    [ChargeHrs] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeSub] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeGST] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeAmt] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SupportIncAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FollowupDate] DATETIME NULL,
    [CreatedDateTime] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [CreatedByUserID] INT NOT NULL DEFAULT 0,
    [LastUpdatedByUserID] INT NOT NULL DEFAULT 0,
    [NumRemindersSent] INT NOT NULL DEFAULT 0,
    [LastReminderSent] DATETIME NULL,
    [ExternalSysLink] NVARCHAR(255) NULL,
    [ExternalSysEmailLink] NVARCHAR(255) NULL,
    [StatusNote] NVARCHAR(255) NULL,
    [EmailedToTRL] INT NOT NULL DEFAULT 0,
    [EmailedToJira] INT NOT NULL DEFAULT 0,
    [ProgressionStatusID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [ClassID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SupportLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SupportNoteID] INT NOT NULL DEFAULT 0,
    [LineType] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [TransactionDate] DATETIME NULL,
    [LineDetail] NVARCHAR(4000) NULL,
    [Hours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Extension] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [SupportTask] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SupportNotesID] INT NOT NULL DEFAULT 0,
    [CodeID] INT NOT NULL DEFAULT 0,
    [ProgressionID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [AssignedTo] INT NOT NULL DEFAULT 0,
    [EnteredBy] INT NOT NULL DEFAULT 0,
    [UpdatedBy] INT NOT NULL DEFAULT 0,
    [FollowUpDate] DATETIME NULL,
    [CompletionDate] DATETIME NULL,
    [CompletionDate_Estimation] DATETIME NULL,
    [Detail] NVARCHAR(4000) NULL,
    [EnteredDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [NumRemindersSent] INT NOT NULL DEFAULT 0,
    [LastReminderSent] DATETIME NULL
)
GO
CREATE TABLE [SupportIncidentDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SupportNotesID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [BatchSerialID] INT NOT NULL DEFAULT 0,
    [BatchSerial] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MFGDate] DATETIME NULL,
    [Notes] NVARCHAR(4000) NULL,
    [DetailHistory] NVARCHAR(4000) NULL,
    [TimeReceived] DATETIME NULL,
    [IncidentNumber] NVARCHAR(255) NULL,
    [ProgressionStatusID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [ClassID] INT NOT NULL DEFAULT 0,
    [IssueRelatedToEnum] INT NOT NULL DEFAULT 0,
    [Comp_ProductID] INT NOT NULL DEFAULT 0,
    [Comp_BatchSerialID] INT NOT NULL DEFAULT 0,
    [Comp_BatchSerial] NVARCHAR(255) NULL,
    [Comp_UseByDate] DATETIME NULL,
    [Comp_MFGDate] DATETIME NULL,
    [Comp_ProductCode] NVARCHAR(255) NULL,
    [Comp_ProductDesc] NVARCHAR(255) NULL,
    [ProductCode] NVARCHAR(255) NULL,
    [ProductDesc] NVARCHAR(255) NULL
)
GO
CREATE TABLE [SupportStatusHistory] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SupportNoteID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [StatusChangedDate] DATETIME NULL,
    [StatusChangedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [SupportFollowUpHistory] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SupportNoteID] INT NOT NULL DEFAULT 0,
    [FollowUpDate] DATETIME NULL,
    [FollowUpDescription] NVARCHAR(255) NULL,
    [FollowUpAllocateToID] INT NOT NULL DEFAULT 0,
    [FollowUpPriorityID] INT NOT NULL DEFAULT 0,
    [FollowUpStatusID] INT NOT NULL DEFAULT 0,
    [FollowUpEnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [PickupDeliveryAreaDepot] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickupDeliveryAreaID] INT NOT NULL DEFAULT 0,
    [DepotID] INT NOT NULL DEFAULT 0,
    [IsDefault] INT NOT NULL DEFAULT 0
)
GO
-- Products: the ML columns (Code, descriptions, notes) are also in [Product_ML] by language.
CREATE TABLE [Product] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [LongDescription] NVARCHAR(255) NULL,
    [ShortDescription] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [SalesNotes] NVARCHAR(MAX) NULL,
    [SalesDescription] NVARCHAR(255) NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ProductTypeID] INT NOT NULL DEFAULT 0,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGSubClassID] INT NOT NULL DEFAULT 0,
    [DGPackGroupID] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber] NVARCHAR(255) NULL,
    [TraceabilityID] INT NOT NULL DEFAULT 0,
    [NonInventoryItem] INT NOT NULL DEFAULT 0,
    [NonSaleableItem] INT NOT NULL DEFAULT 0,
    [BuyItem] INT NOT NULL DEFAULT 0,
    [MakeItem] INT NOT NULL DEFAULT 0,
    [SOH_UOMID] INT NOT NULL DEFAULT 0,
    [Purchase_UOMID] INT NOT NULL DEFAULT 0,
    [Storage_UOMID] INT NOT NULL DEFAULT 0,
    [Sales_UOMID] INT NOT NULL DEFAULT 0,
    [Shipping_UOMID] INT NOT NULL DEFAULT 0,
    [TaxRateID] INT NOT NULL DEFAULT 0,
    [PackSize] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CostPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [KiloPriced] INT NOT NULL DEFAULT 0,
    [FIFOAlertDays] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [DateCreated] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [DGEPGNumber] NVARCHAR(255) NULL,
    [DGPackTypeUOMID] INT NOT NULL DEFAULT 0,
    [FlashPoint] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Hazchem] NVARCHAR(255) NULL,
    [SDSEffectiveDate] DATETIME NULL,
    [IMDGCodePageNo] NVARCHAR(255) NULL,
    [ProtectionID] INT NOT NULL DEFAULT 0,
    [PoisonSchedule] NVARCHAR(255) NULL,
    [ContainerType] NVARCHAR(255) NULL,
    [SpecificGravity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ExciseDutyID] INT NOT NULL DEFAULT 0,
    [LastCostDate] DATETIME NULL,
    [LastPurchaseCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastPurchaseDate] DATETIME NULL,
    [LastLabourCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastOverheadCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastMaterialCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastExternalProcCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastPackagingCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastProductionDate] DATETIME NULL,
    [LastLandedCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastSupplierID] INT NOT NULL DEFAULT 0,
    [FormulaID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [AlwaysPackaged] INT NOT NULL DEFAULT 0,
    [ShelfLifeInterval] INT NOT NULL DEFAULT 0,
    [ShelfLifeIntervalID] INT NOT NULL DEFAULT 0,
    [MfgDateRequired] INT NOT NULL DEFAULT 0,
    [Wastage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [RcptTestInterval] INT NOT NULL DEFAULT 0,
    [RcptTestIntervalID] INT NOT NULL DEFAULT 0,
    [LastRcptTestDate] DATETIME NULL,
    [COARequired] INT NOT NULL DEFAULT 0,
    [MandQARelease] INT NOT NULL DEFAULT 0,
    [ReceiptQuSetID] INT NOT NULL DEFAULT 0,
    [CompletionQuSetID] INT NOT NULL DEFAULT 0,
    [DespatchQuSetID] INT NOT NULL DEFAULT 0,
    [BatchStartQuSetID] INT NOT NULL DEFAULT 0,
    [BatchFinishQuSetID] INT NOT NULL DEFAULT 0,
    [BatchIntervalQuSetID] INT NOT NULL DEFAULT 0,
    [ShiftStartQuSetID] INT NOT NULL DEFAULT 0,
    [ShiftFinishQuSetID] INT NOT NULL DEFAULT 0,
    [BatchIssueQuSetID] INT NOT NULL DEFAULT 0,
    [NoMixedPackages] INT NOT NULL DEFAULT 0,
    [QATestInterval] INT NOT NULL DEFAULT 0,
    [PurchaserID] INT NOT NULL DEFAULT 0,
    [CostMethodID] INT NOT NULL DEFAULT 0,
    [PackagePrefixID] INT NOT NULL DEFAULT 0,
    [ServingSize] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PosRelDateFormatID] INT NOT NULL DEFAULT 0,
    [IsPrototypeFlag] INT NOT NULL DEFAULT 0,
    [PurchasingOfficerID] INT NOT NULL DEFAULT 0,
    [PurchasingMethodID] INT NOT NULL DEFAULT 0,
    [ReplenishMethodID] INT NOT NULL DEFAULT 0,
    [SundryItem] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [FileMakerExternalID] INT NOT NULL DEFAULT 0,
    [ProductLineID] INT NOT NULL DEFAULT 0,
    [ProductSeriesID] INT NOT NULL DEFAULT 0,
    [InwardScanTypeID] INT NOT NULL DEFAULT 0,
    [OutwardScanTypeID] INT NOT NULL DEFAULT 0,
    [StocktakeScanTypeID] INT NOT NULL DEFAULT 0,
    [MovementScanTypeID] INT NOT NULL DEFAULT 0,
    [FreeStorageDays] INT NOT NULL DEFAULT 0,
    [SerialBatchLength] INT NOT NULL DEFAULT 0,
    [StorageProdGroupID] INT NOT NULL DEFAULT 0,
    [DefaultSalesOrderTypeID] INT NOT NULL DEFAULT 0,
    [ProductSalesGroupID] INT NOT NULL DEFAULT 0,
    [ProductFinanceGroupID] INT NOT NULL DEFAULT 0,
    [PriorityReleaseFlag] INT NOT NULL DEFAULT 0,
    [IsKitProduct] INT NOT NULL DEFAULT 0,
    [IsKitAssembledPrePick] INT NOT NULL DEFAULT 0,
    [KitDescription] NVARCHAR(MAX) NULL,
    [WEBBodyText] NVARCHAR(MAX) NULL,
    [CycleCountCategoryID] INT NOT NULL DEFAULT 0,
    [AcceptableCountVariance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WMSProductID] INT NOT NULL DEFAULT 0,
    [ProductColourObjectID] INT NOT NULL DEFAULT 0,
    [ProductColourObjectID2] INT NOT NULL DEFAULT 0,
    [ProductColourObjectID3] INT NOT NULL DEFAULT 0,
    [ProductMaterialID] INT NOT NULL DEFAULT 0,
    [ProductColourID] INT NOT NULL DEFAULT 0,
    [MFGProgrammingCode] NVARCHAR(255) NOT NULL DEFAULT '',
    [ProductStatsGroupID] INT NOT NULL DEFAULT 0,
    [IsAccessoryKit] INT NOT NULL DEFAULT 0,
    [ProductSizeID] INT NOT NULL DEFAULT 0,
    [ProductStyleID] INT NOT NULL DEFAULT 0,
    [DepartmentID] INT NOT NULL DEFAULT 0,
    [useMFGProductGrainOrientation] INT NOT NULL DEFAULT 0,
    [WeightTowball] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WeightTare] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WeightLoading] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IncludeSlipSheet] INT NOT NULL DEFAULT 0,
    [ProductImage] VARBINARY(MAX) NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [Product_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(255) NULL,
    [LongDescription] NVARCHAR(255) NULL,
    [ShortDescription] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(255) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [SalesNotes] NVARCHAR(255) NULL,
    [SalesDescription] NVARCHAR(255) NULL
)
GO
CREATE TABLE [UserGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [ManagerID] INT NULL
)
GO
CREATE TABLE [TMS_Manifest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestNumber] NVARCHAR(255) NULL,
    [DateEntered] DATETIME NULL,
    [FromDepotID] INT NOT NULL DEFAULT 0,
    [ToDepotID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [EstStartDateTime] DATETIME NULL,
    [EstFinishDateTime] DATETIME NULL,
    [ActStartDateTime] DATETIME NULL,
    [ActFinishDateTime] DATETIME NULL,
    [StartOdometer] INT NOT NULL DEFAULT 0,
    [FinishOdometer] INT NOT NULL DEFAULT 0,
    [RouteCodeID] INT NOT NULL DEFAULT 0,
    [VehicleTypeID] INT NOT NULL DEFAULT 0,
    [LoadTypeID] INT NOT NULL DEFAULT 0,
    [LoadedBy] NVARCHAR(255) NULL,
    [SealNumber] NVARCHAR(255) NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [TruckID] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [SubcontractorRegNo] NVARCHAR(255) NULL,
    [SubcontractorInvoiceRef] NVARCHAR(255) NULL,
    [SubcontractorCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CarrierID] INT NOT NULL DEFAULT 0,
    [Vessel] NVARCHAR(255) NULL,
    [CarrierInvoiceRef] NVARCHAR(255) NULL,
    [CarrierCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Note] NVARCHAR(255) NULL,
    [ManifestKilometres] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ManifestHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [FromLocationType] INT NOT NULL DEFAULT 0,
    [ToLocationType] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [OverrideCarrierCost] INT NOT NULL DEFAULT 0,
    [OverrideSubCost] INT NOT NULL DEFAULT 0,
    [TotalCosts] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsParent] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [BulkSlipPrintNeededFlag] INT NOT NULL DEFAULT 0,
    [ChargedHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [IsDriverToldStartTime] INT NOT NULL DEFAULT 0,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [PrintCount] INT NOT NULL DEFAULT 0,
    [LabelsVerifiedFlag] INT NOT NULL DEFAULT 0,
    [SentToCarrierFlag] INT NOT NULL DEFAULT 0,
    [ExternalReference] NVARCHAR(255) NULL,
    [TotalRevenue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [ExportedToFleetManager] INT NOT NULL DEFAULT 0,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [CarrierInvoiceID] INT NOT NULL DEFAULT 0,
    [DepartmentID] INT NOT NULL DEFAULT 0,
    [PickListPrintCount] INT NOT NULL DEFAULT 0,
    [TotalRevenueUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_ManifestContainer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ContainerNo] NVARCHAR(255) NULL,
    [SealNo] NVARCHAR(255) NULL,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [DeHire] NVARCHAR(255) NULL,
    [ContainerID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestExtraCost] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Quantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Override] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestFleet] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Cubic] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Items] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Pallets] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PalletSpaces] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Consignments] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestDriver] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [DriverID] INT NOT NULL DEFAULT 0,
    [MainDriver] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestTimes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [EstStartTime] DATETIME NULL,
    [EstEndTime] DATETIME NULL,
    [ActStartTime] DATETIME NULL,
    [ActEndTime] DATETIME NULL,
    [ActStartOdo] INT NOT NULL DEFAULT 0,
    [ActEndOdo] INT NOT NULL DEFAULT 0,
    [RowOrder] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestDeliveryRun] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ProdReportGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GroupID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [LockedProducts] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(50) NULL
)
GO
-- Transport (TMS): container tracking statuses (eTMSContainerStatus in NumField1), read once per process by clsTMSContainerStatusVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONTAINER_TRACKING_STATUS', 'PROPOSED', 'Proposed', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONTAINER_TRACKING_STATUS', 'DEPARTED', 'Departed', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONTAINER_TRACKING_STATUS', 'INTRANSIT', 'In transit', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONTAINER_TRACKING_STATUS', 'ARRIVED', 'Arrived', 4)
GO
-- Stock: every change of stock on hand is a [WMS_StockTransaction] (TransactionType a StockTransType,
-- ReferenceID its document, e.g. a [WMS_StockAdjustment] numbered by the AUTO_NUMBER STOCK_ADJUSTMENT).
CREATE TABLE [WMS_StockAdjustment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [AdjustmentNo] NVARCHAR(20) NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [AdjustmentDate] DATETIME NULL,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ActualAdjustmentDate] DATETIME NULL
)
GO
CREATE TABLE [WMS_StockAdjustmentLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockAdjustmentID] INT NOT NULL DEFAULT 0,
    [ProductCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [StockTransactionID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(50) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TransactionDate] DATETIME NULL,
    [TransactionType] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [ManualReason] NVARCHAR(255) NULL,
    [Reference] NVARCHAR(255) NULL,
    [UOMID] INT NOT NULL DEFAULT 0,
    [TransactionQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DocumentDate] DATETIME NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [PackageID] INT NOT NULL DEFAULT 0,
    [ReferenceDetailLineID] INT NOT NULL DEFAULT 0,
    [NonTraceSerialBatch] NVARCHAR(50) NULL,
    [isImported] INT NOT NULL DEFAULT 0,
    [DateExported] DATETIME NULL,
    [isExported] INT NOT NULL DEFAULT 0,
    [IsProcessed] INT NOT NULL DEFAULT 0,
    [DocDateOpenBalQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TxnDateOpenBalQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- Transport (TMS): drivers, fleet (vehicles) and vehicle types, each with its text by language.
CREATE TABLE [TMS_Driver] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EmployeeNo] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [DepotID] INT NOT NULL DEFAULT 0,
    [LicenseTypeID] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [Position] NVARCHAR(255) NULL,
    [Comments] NVARCHAR(255) NULL,
    [EmployeeNotes] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [EmployeeGroupID] INT NOT NULL DEFAULT 0,
    [StartDate] DATETIME NULL,
    [EndDate] DATETIME NULL,
    [Salary] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Allowance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ContractID] INT NOT NULL DEFAULT 0,
    [AddressID] INT NOT NULL DEFAULT 0,
    [TelephoneNo] NVARCHAR(255) NULL,
    [AltPhoneNo] NVARCHAR(255) NULL,
    [EmailAddress] NVARCHAR(255) NULL,
    [LicenseStateID] INT NOT NULL DEFAULT 0,
    [LicenseExpiryDate] DATETIME NULL,
    [LicenseCheckDate] DATETIME NULL,
    [DOB] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [MedCheckIntervalID] INT NOT NULL DEFAULT 0,
    [MedicalOKFlag] INT NOT NULL DEFAULT 0,
    [LastMedicalDate] DATETIME NULL,
    [NextMedicalDue] DATETIME NULL,
    [MedicalNotes] NVARCHAR(255) NULL,
    [IndustryBFMAccr] INT NOT NULL DEFAULT 0,
    [AccreditationNo] NVARCHAR(255) NULL,
    [AccreditationCourseID] INT NOT NULL DEFAULT 0,
    [DateIndustryAccred] DATETIME NULL,
    [CompanyBFMAccr] INT NOT NULL DEFAULT 0,
    [DateCompanyAccred] DATETIME NULL,
    [LicenceNo] NVARCHAR(255) NULL,
    [GPSDriverID] NVARCHAR(255) NULL,
    [GPSPinCode] NVARCHAR(255) NULL,
    [GPSLastUpdated] DATETIME NULL,
    [Surname] NVARCHAR(255) NULL,
    [FirstName] NVARCHAR(255) NULL,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [HourlyRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LoginQuSetID] INT NOT NULL DEFAULT 0,
    [LogoffQuSetID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_Driver_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DriverID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [EmployeeNo] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [Position] NVARCHAR(255) NULL,
    [Comments] NVARCHAR(255) NULL,
    [EmployeeNotes] NVARCHAR(255) NULL,
    [Surname] NVARCHAR(255) NULL,
    [Firstname] NVARCHAR(255) NULL
)
GO
CREATE TABLE [Fleet] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FleetNo] NVARCHAR(255) NULL,
    [VehicleTypeID] INT NOT NULL DEFAULT 0,
    [VehicleMakeID] INT NOT NULL DEFAULT 0,
    [VehicleModelID] INT NOT NULL DEFAULT 0,
    [FleetStatusID] INT NOT NULL DEFAULT 0,
    [RegistrationNo] NVARCHAR(255) NULL,
    [RegisteredStateID] INT NOT NULL DEFAULT 0,
    [InServiceDate] DATETIME NULL,
    [OutServiceDate] DATETIME NULL,
    [YearFirstRegistered] INT NOT NULL DEFAULT 0,
    [GCM] INT NOT NULL DEFAULT 0,
    [GVM] INT NOT NULL DEFAULT 0,
    [YearManufacture] INT NOT NULL DEFAULT 0,
    [Tare] INT NOT NULL DEFAULT 0,
    [FuelTypeID] INT NOT NULL DEFAULT 0,
    [AccessoryEquipment] NVARCHAR(255) NULL,
    [PalletCapacity] INT NOT NULL DEFAULT 0,
    [LastOdometerReading] DATETIME NULL,
    [OdometerIndicated] INT NOT NULL DEFAULT 0,
    [OdometerActual] INT NOT NULL DEFAULT 0,
    [OdometerReadingTypeID] INT NOT NULL DEFAULT 0,
    [AverageKM] INT NOT NULL DEFAULT 0,
    [OwningBranchID] INT NOT NULL DEFAULT 0,
    [OperatingBranchID] INT NOT NULL DEFAULT 0,
    [FuelCapacity] INT NOT NULL DEFAULT 0,
    [ChassisNo] NVARCHAR(255) NULL,
    [BodySizeInternalLength] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BodySizeInternaHeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BodySizeInternaWidth] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CubicCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WeightCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LitreCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EngineMakeID] INT NOT NULL DEFAULT 0,
    [EngineNoOnBlock] NVARCHAR(255) NULL,
    [EngineModelSeries] NVARCHAR(255) NULL,
    [HorsePower] INT NOT NULL DEFAULT 0,
    [OpeningIndicatedOdometer] INT NOT NULL DEFAULT 0,
    [OpeningActualOdometer] INT NOT NULL DEFAULT 0,
    [PurchaseDate] DATETIME NULL,
    [PurchasePrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GL_Location] INT NOT NULL DEFAULT 0,
    [GL_CostCentreID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [RegistrationDueDate] DATETIME NULL,
    [TankLicenceNo] NVARCHAR(255) NULL,
    [TankLicenceDueDate] DATETIME NULL,
    [SaleDate] DATETIME NULL,
    [SalePrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [InsuranceDueDate] DATETIME NULL,
    [InsuranceCompanyID] INT NOT NULL DEFAULT 0,
    [InsuranceValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PolicyNo] NVARCHAR(255) NULL,
    [OwnerTypeID] INT NOT NULL DEFAULT 0,
    [OwnerID] INT NOT NULL DEFAULT 0,
    [OperatingDepotID] INT NOT NULL DEFAULT 0,
    [LicenseTypeRequiredID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [CommodityID] INT NOT NULL DEFAULT 0,
    [UserDef1ID] INT NOT NULL DEFAULT 0,
    [UserDef2ID] INT NOT NULL DEFAULT 0,
    [UserDef3ID] INT NOT NULL DEFAULT 0,
    [AverageKMLitre] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SleeperEquiped] INT NOT NULL DEFAULT 0,
    [FleetGroupID] INT NOT NULL DEFAULT 0,
    [FleetVehicleNo] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [GPSUnit] NVARCHAR(255) NULL,
    [GPSSystemID] INT NOT NULL DEFAULT 0,
    [NHVRAccreditationFlag] INT NOT NULL DEFAULT 0,
    [LabelNo] NVARCHAR(255) NULL,
    [CertOfFitnessDate] DATETIME NULL,
    [MaintenanceFlag] INT NOT NULL DEFAULT 0,
    [MaintenanceEntryDate] DATETIME NULL,
    [MaintenanceExitDate] DATETIME NULL,
    [MassFlag] INT NOT NULL DEFAULT 0,
    [MassEntryDate] DATETIME NULL,
    [MassExitDate] DATETIME NULL,
    [ServiceDueDate] DATETIME NULL,
    [HydrostaticTestingDueDate] DATETIME NULL,
    [VentValveTestingDueDate] DATETIME NULL,
    [ExternalVehicleID] NVARCHAR(255) NULL
)
GO
CREATE TABLE [Fleet_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FleetID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [FleetNo] NVARCHAR(255) NULL,
    [AccessoryEquipment] NVARCHAR(255) NULL,
    [EngineModelSeries] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_VehicleType] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Tyres] INT NOT NULL DEFAULT 0,
    [Spares] INT NOT NULL DEFAULT 0,
    [KGCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CubicCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ContainerCapacity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PreTripQuestionSetID] INT NOT NULL DEFAULT 0,
    [PrimeMoverFlag] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [AverageDistance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CasualFlag] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [ManifestStartQuSetID] INT NOT NULL DEFAULT 0,
    [ManifestCompleteQuSetID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_VehicleType_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [VehicleTypeID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
-- Stock on hand: by product and warehouse ([WMS_ProdWH]), and batch ([WMS_ProdWHBatch]), and bin ([WMS_ProdWHBatchBin]).
CREATE TABLE [WMS_ProdWH] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [ReceiptBinLocationID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [BinMinCapacity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BinStorageType] INT NOT NULL DEFAULT 0,
    [CommittedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CycleCountCategoryID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [DateLastMovement] DATETIME NULL,
    [DateLastStocktake] DATETIME NULL,
    [FcstAvgDailyUseMFG] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FcstAvgDailyUseSales] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FcstCommittedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FcstOnOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [GradedReservedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [GradedSOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [InTransitQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LeadTime] INT NOT NULL DEFAULT 0,
    [FcstMFGCommittedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FcstMfgOnOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MFGCommittedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MFGOnOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MaxStockLevel] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MinOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MinStockLevel] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MinStockLevelDays] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OnOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OrderMultiple] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReservedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [StocktakeQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UseDefaultBinOnly] INT NOT NULL DEFAULT 0,
    [WIPQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [EstimatedLowStockDate] DATETIME NULL,
    [EstimatedLowStockQty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ProdWHBatch] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(50) NOT NULL DEFAULT '',
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [CommittedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [InTransitQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OnOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [WIPQty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ProdWHBatchBin] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(50) NOT NULL DEFAULT '',
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [LastMovement] DATETIME NULL,
    [LastReceiptDate] DATETIME NULL,
    [LastStocktake] DATETIME NULL,
    [ReservedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [InStockTake] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [CRM_Notes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TxnNo] NVARCHAR(50) NULL,
    [TxnDate] DATETIME NULL,
    [IsProspect] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [ManagerID] INT NOT NULL DEFAULT 0,
    [CompletionDate] DATETIME NULL,
    [RecurrenceFlag] INT NOT NULL DEFAULT 0,
    [RecurrenceInterval] INT NOT NULL DEFAULT 0,
    [RecurrenceIntervalID] INT NOT NULL DEFAULT 0,
    [NextDueDate] DATETIME NULL,
    [NotesTypeID] INT NOT NULL DEFAULT 0,
    [PreviousTaskID] INT NOT NULL DEFAULT 0,
    [ProspectID] INT NOT NULL DEFAULT 0,
    [Contact] NVARCHAR(255) NULL,
    [Reference] NVARCHAR(255) NULL,
    [DocReferenceType] INT NOT NULL DEFAULT 0,
    [DocReferenceID] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [CodeID] INT NOT NULL DEFAULT 0,
    [Detail] NVARCHAR(4000) NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [FollowupDate] DATETIME NULL,
    [CreatedDateTime] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [CreatedByUserID] INT NOT NULL DEFAULT 0,
    [LastUpdatedByUserID] INT NOT NULL DEFAULT 0,
    [AssignedToUserID] INT NOT NULL DEFAULT 0,
    [ProgressionStatusID] INT NOT NULL DEFAULT 0,
    [LastReminder] DATETIME NULL
)
GO
CREATE TABLE [TMS_Odometer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FleetID] INT NOT NULL DEFAULT 0,
    [InstallDate] DATETIME NULL,
    [InstallOdomKms] INT NOT NULL DEFAULT 0,
    [Offset] INT NOT NULL DEFAULT 0,
    [RetiredDate] DATETIME NULL,
    [RetireOdomKms] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_OdometerReading] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FleetID] INT NOT NULL DEFAULT 0,
    [ReadDate] DATETIME NULL,
    [IndicatedOdomKms] INT NOT NULL DEFAULT 0,
    [ActualOdomKms] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [Confirmed] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0
)
GO
-- A bin's stock by receipt (for first-in first-out), and the stock transactions that took from each receipt.
CREATE TABLE [WMS_ProdWHBatchBinReceipt] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ReceiptDate] DATETIME NULL,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProdWHBatchBinID] INT NOT NULL DEFAULT 0,
    [NegativeReceiptFlag] INT NOT NULL DEFAULT 0,
    [ReferenceDetailLineID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ProdWHBatchBinReceiptTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProdWHBatchBinReceiptID] INT NOT NULL DEFAULT 0,
    [StockTransactionID] INT NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ReceiptTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReceiptID] INT NOT NULL DEFAULT 0,
    [DocumentDate] DATETIME NULL,
    [TransactionDate] DATETIME NULL,
    [TransactionQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TransactionType] INT NOT NULL DEFAULT 0
)
GO
-- A product's cost from EffectiveDate on (Pricing.clsProductCost).
CREATE TABLE [ProductCost] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [EffectiveDate] DATETIME NULL,
    [CostPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MaterialCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LabourCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OverheadCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExternalProcCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PackagingCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProvisionalFlag] INT NOT NULL DEFAULT 0,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_Tyre] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TyreNumber] NVARCHAR(255) NULL,
    [SerialNumber] NVARCHAR(255) NULL,
    [BatchNumber] NVARCHAR(255) NULL,
    [BarCode] NVARCHAR(255) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [CaseExpectedRetreads] INT NOT NULL DEFAULT 0,
    [CaseActualRetreads] INT NOT NULL DEFAULT 0,
    [CaseProposedKms] INT NOT NULL DEFAULT 0,
    [CaseAccumulatedKms] INT NOT NULL DEFAULT 0,
    [RetreadProposedKms] INT NOT NULL DEFAULT 0,
    [RetreadActualKms] INT NOT NULL DEFAULT 0,
    [CurrentTreadDepth] INT NOT NULL DEFAULT 0,
    [PurchaseCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PurchaseDate] DATETIME NULL,
    [CurrentFleetID] INT NOT NULL DEFAULT 0,
    [CurrentLocationID] INT NOT NULL DEFAULT 0,
    [CurrentPosition] INT NOT NULL DEFAULT 0,
    [LastInspectionDate] DATETIME NULL,
    [InspectionFreqDays] INT NOT NULL DEFAULT 0,
    [RetireDate] DATETIME NULL,
    [RetireReasonID] INT NOT NULL DEFAULT 0,
    [MiscNotesID] INT NOT NULL DEFAULT 0,
    [Branded] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [EnteredDate] DATETIME NULL,
    [CurrentMovement] INT NOT NULL DEFAULT 0,
    [PreviousFleetID] INT NOT NULL DEFAULT 0,
    [PreviousPosition] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_TyreMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DateIn] DATETIME NULL,
    [DateOut] DATETIME NULL,
    [TyreID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0,
    [ActualOdomStart] INT NOT NULL DEFAULT 0,
    [IndicatedOdomStart] INT NOT NULL DEFAULT 0,
    [TreadDepthStart] INT NOT NULL DEFAULT 0,
    [ActualOdomLast] INT NOT NULL DEFAULT 0,
    [IndicatedOdomLast] INT NOT NULL DEFAULT 0,
    [TreadDepthCurrent] INT NOT NULL DEFAULT 0,
    [CurrentPosition] INT NOT NULL DEFAULT 0,
    [Completed] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [Comments] NVARCHAR(255) NULL
)
GO
-- Stock movements: a [StockMovement] (numbered by the AUTO_NUMBER STOCK_MOVEMENT) moves its lines' batches from bin to bin.
CREATE TABLE [StockMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockMovementNo] NVARCHAR(20) NULL,
    [StockMovementDate] DATETIME NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [FromWarehouseID] INT NOT NULL DEFAULT 0,
    [ToWarehouseID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedDateTime] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [FromWhsAreaID] INT NOT NULL DEFAULT 0,
    [FromWorkCentreID] INT NOT NULL DEFAULT 0,
    [ToWhsAreaID] INT NOT NULL DEFAULT 0,
    [ToWorkCentreID] INT NOT NULL DEFAULT 0,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [ReplenishMethodID] INT NOT NULL DEFAULT 0,
    [ProdReportGroupID] INT NOT NULL DEFAULT 0,
    [StockMovementType] INT NOT NULL DEFAULT 0,
    [KitProductID] INT NOT NULL DEFAULT 0,
    [KitBinLocationID] INT NOT NULL DEFAULT 0,
    [KitQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ConvertProduct] INT NOT NULL DEFAULT 0,
    [MfgDate] DATETIME NULL,
    [SellPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ActualMovementDate] DATETIME NULL
)
GO
CREATE TABLE [StockMovementLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockMovementID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [TransferQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ToProductID] INT NOT NULL DEFAULT 0,
    [ProductCost] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockMovementBatchDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockMovementLineID] INT NOT NULL DEFAULT 0,
    [StockMovementID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(50) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [MfgDate] DATETIME NULL,
    [UseByDate] DATETIME NULL,
    [TransferQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FromProdWHBatchBinID] INT NOT NULL DEFAULT 0,
    [ToBinLocationID] INT NOT NULL DEFAULT 0,
    [NewGradeID] INT NOT NULL DEFAULT 0,
    [FromSOHQtyPicked] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ToSOHQtyPutAway] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyReserved] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [RegradeReasonID] INT NOT NULL DEFAULT 0,
    [ManualReason] NVARCHAR(255) NULL,
    [ToProductID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockMovementPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockMovementID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [FromBinLocationID] INT NOT NULL DEFAULT 0,
    [ToBinLocationID] INT NOT NULL DEFAULT 0
)
GO
-- Transport (TMS): charge zones (by depot pair or by delivery-zone pair) and area-to-area routes.
CREATE TABLE [ChargeZone] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [FromDepotID] INT NOT NULL DEFAULT 0,
    [ToDepotID] INT NOT NULL DEFAULT 0,
    [FromDeliveryZoneID] INT NOT NULL DEFAULT 0,
    [ToDeliveryZoneID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [TransitDays] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ChargeZone_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [AreaToArea] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SenderAreaID] INT NOT NULL DEFAULT 0,
    [ReceiverAreaID] INT NOT NULL DEFAULT 0,
    [ReciprocalFlag] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [NumberKMs] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumberHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_DriverDocument] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FileName] NVARCHAR(255) NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [DisplayFileName] NVARCHAR(255) NULL,
    [WhenAdded] DATETIME NULL,
    [AddedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_GPSDriver] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DriverID] INT NOT NULL DEFAULT 0,
    [GPSDriverID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0
)
GO
-- Manufacturing formulas (clsFormula): the header, its lines, costs, wastage, linked products and history.
CREATE TABLE [FML_Formula] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [Version] INT NOT NULL DEFAULT 0,
    [DefaultEntry] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [AdvisoryMessage] NVARCHAR(MAX) NULL,
    [SpecificGravity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [BaseQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TheoreticalLoss] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [IsPrototypeFlag] INT NOT NULL DEFAULT 0,
    [ReProcessingFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_FormulaLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FormulaID] INT NOT NULL,
    [ParentID] INT NOT NULL DEFAULT 0,
    [TopLevel] INT NOT NULL DEFAULT 0,
    [SortingPosition] INT NOT NULL DEFAULT 0,
    [MixHeading] INT NOT NULL DEFAULT 0,
    [MixName] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [Level] INT NOT NULL DEFAULT 0,
    [OtherFormulaID] INT NOT NULL DEFAULT 0,
    [IsPackaging] INT NOT NULL DEFAULT 0,
    [IsPrePack] INT NOT NULL DEFAULT 0,
    [ParentProductID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_FormulaCost] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FormulaID] INT NOT NULL,
    [CostID] INT NOT NULL DEFAULT 0,
    [CostValue] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ParentProductID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_Wastage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FormulaID] INT NOT NULL,
    [FormulaLineID] INT NOT NULL DEFAULT 0,
    [FinishedProductID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Wastage] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TargetAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DeclaredAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TargetUOMID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_FormulaProduct] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL,
    [FormulaID] INT NOT NULL,
    [IsDefault] INT NOT NULL DEFAULT 0,
    [Wastage] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_FormulaHistory] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LogWhen] DATETIME NULL,
    [Action] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [FormulaID] INT NOT NULL
)
GO
-- Bills of materials (clsBOM): the header per product and version, and its process (component) rows.
CREATE TABLE [MFG_BOM] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(100) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Version] INT NOT NULL DEFAULT 0,
    [DefaultEntry] INT NOT NULL DEFAULT 0,
    [Drawing] NVARCHAR(255) NULL,
    [DrawingReference] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [YearText] NVARCHAR(50) NULL,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [MFG_BOMProcess] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BOMID] INT NOT NULL,
    [OtherBOMID] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [TopLevel] INT NOT NULL DEFAULT 0,
    [SortingPosition] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [Level] INT NOT NULL DEFAULT 0,
    [DebitAssemblyOnly] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [DrawingReference] NVARCHAR(255) NULL,
    [UnitLength] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitWidth] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitCount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ApplyProductGrainOrientation] INT NOT NULL DEFAULT 0
)
GO
-- Purchase orders (clsPurchaseOrder): the header of each order; its number comes from the AUTO_NUMBER
-- parameter PURCHASE_ORDER once the order is in.
CREATE TABLE [PurchaseOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [BackOrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [SupplierManFlag] INT NOT NULL DEFAULT 0,
    [SupplierName] NVARCHAR(255) NOT NULL DEFAULT '',
    [SupplierAddressID] INT NOT NULL DEFAULT 0,
    [SupplierSenderReceiverID] INT NOT NULL DEFAULT 0,
    [SupplierContact] NVARCHAR(255) NOT NULL DEFAULT '',
    [SupplierTelephone] NVARCHAR(255) NOT NULL DEFAULT '',
    [SupplierFax] NVARCHAR(255) NOT NULL DEFAULT '',
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ReceiverManFlag] INT NOT NULL DEFAULT 0,
    [ReceiverName] NVARCHAR(255) NOT NULL DEFAULT '',
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverContact] NVARCHAR(255) NOT NULL DEFAULT '',
    [ReceiverTelephone] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderDate] DATETIME NULL,
    [DateWanted] DATETIME NULL,
    [AllowEarlyFlag] INT NOT NULL DEFAULT 0,
    [AllowBackorderFlag] INT NOT NULL DEFAULT 0,
    [ShipVia] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderTypeID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [BuyExchangeRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BuyExchangeRateOrig] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OrigCurrencyID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [ETADate] DATETIME NULL,
    [Instructions] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderNotes] NVARCHAR(255) NOT NULL DEFAULT '',
    [DeliveryDocketNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [ReceiptDate] DATETIME NULL,
    [ReceiptedByID] INT NOT NULL DEFAULT 0,
    [ReceiptNotes] NVARCHAR(255) NOT NULL DEFAULT '',
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalSubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [OverseasOrder] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [MaxNumberUsed] INT NOT NULL DEFAULT 0,
    [ExtMovementFlag] INT NOT NULL DEFAULT 0,
    [AuthorisedByID] INT NOT NULL DEFAULT 0,
    [ExportedDate] DATETIME NULL,
    [CostsNotUpdated] INT NOT NULL DEFAULT 0,
    [IncotermID] INT NOT NULL DEFAULT 0,
    [CostPort] NVARCHAR(255) NOT NULL DEFAULT '',
    [PaymentTermsID] INT NOT NULL DEFAULT 0,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [IsRecalcExchangeRate] INT NOT NULL DEFAULT 0,
    [ExpectedCartons] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [AllowReceiptByCarton] INT NOT NULL DEFAULT 0,
    [TotalCartons] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ActualReceiptDate] DATETIME NULL,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [PostProcessed] INT NOT NULL DEFAULT 0,
    [UpdateDateTimeOffset] DATETIMEOFFSET NULL
)
GO
-- Stock orders (clsStockOrder): stock a principal sends into a warehouse, each order header assigned to
-- the user who receipts it (AssignedToID).
CREATE TABLE [StockOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OrderNo] NVARCHAR(255) NULL,
    [BackOrderNo] NVARCHAR(255) NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [PrincipalManFlag] INT NOT NULL DEFAULT 0,
    [PrincipalSenderID] INT NOT NULL DEFAULT 0,
    [PrincipalName] NVARCHAR(255) NULL,
    [PrincipalAddressID] INT NOT NULL DEFAULT 0,
    [PrincipalContact] NVARCHAR(255) NULL,
    [PrincipalTelephone] NVARCHAR(255) NULL,
    [PrincipalFax] NVARCHAR(255) NULL,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [SupplierManFlag] INT NOT NULL DEFAULT 0,
    [SupplierName] NVARCHAR(255) NULL,
    [SupplierAddressID] INT NOT NULL DEFAULT 0,
    [SupplierContact] NVARCHAR(255) NULL,
    [SupplierTelephone] NVARCHAR(255) NULL,
    [SupplierFax] NVARCHAR(255) NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ReceiverManFlag] INT NOT NULL DEFAULT 0,
    [ReceiverName] NVARCHAR(255) NULL,
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverContact] NVARCHAR(255) NULL,
    [ReceiverTelephone] NVARCHAR(255) NULL,
    [OrderDate] DATETIME NULL,
    [DateWanted] DATETIME NULL,
    [AllowEarlyFlag] INT NOT NULL DEFAULT 0,
    [AllowPartialFlag] INT NOT NULL DEFAULT 0,
    [ShipVia] NVARCHAR(255) NULL,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL,
    [OrderTypeID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [BuyExchangeRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SellExchangeRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [ETADate] DATETIME NULL,
    [Instructions] NVARCHAR(255) NULL,
    [OrderNotes] NVARCHAR(255) NULL,
    [DeliveryDocketNo] NVARCHAR(255) NULL,
    [ReceiptDate] DATETIME NULL,
    [ReceiptedByID] INT NOT NULL DEFAULT 0,
    [ReceiptNotes] NVARCHAR(255) NULL,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [OverseasOrder] INT NOT NULL DEFAULT 0,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [ImportedFlag] INT NOT NULL DEFAULT 0,
    [SupplierInvoiceNo] NVARCHAR(255) NULL,
    [JobReference] NVARCHAR(255) NULL,
    [RequiresPickup] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NULL,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [AllItemsScanned] INT NOT NULL DEFAULT 0,
    [CustomerDocRef] NVARCHAR(255) NULL,
    [IsStockReturn] INT NOT NULL DEFAULT 0,
    [ReleaseForReceipt] INT NOT NULL DEFAULT 0,
    [PickupNotificationSent] INT NOT NULL DEFAULT 0,
    [ExternalOrderType] NVARCHAR(255) NULL,
    [EDIResponsePrincipalWH] NVARCHAR(255) NULL,
    [PickupDate] DATETIME NULL,
    [ExternalInvoiceStatus] NVARCHAR(255) NULL,
    [CreatedFromCustomerOrder] INT NOT NULL DEFAULT 0
)
GO
-- Sales order lines: the product, quantities (entered and in stock units, SOHQuantity the committed one), prices and tax of each line.
CREATE TABLE [SalesOrderLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BackOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CataloguePrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NOT NULL DEFAULT '',
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ConsolidPickingSlipID] INT NOT NULL DEFAULT 0,
    [DeliveryUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DespatchDate] DATETIME NULL,
    [DiscPercentage] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscountAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExciseID] INT NOT NULL DEFAULT 0,
    [ExciseRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExciseUnit] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExcludeFromSalesStats] INT NOT NULL DEFAULT 0,
    [ExternalConsignmentReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [ExternalConsignmentStatus] NVARCHAR(255) NOT NULL DEFAULT '',
    [FinancialCredit] INT NOT NULL DEFAULT 0,
    [HideOnReceipt] INT NOT NULL DEFAULT 0,
    [InvoiceLineID] INT NOT NULL DEFAULT 0,
    [KiloPriced] INT NOT NULL DEFAULT 0,
    [LineCompleted] INT NOT NULL DEFAULT 0,
    [LineExtension] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineForSenderReceiverID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTypeID] INT NOT NULL DEFAULT 0,
    [LocalLineExtension] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LocalUnitPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ManualCost] INT NOT NULL DEFAULT 0,
    [ManualPrice] INT NOT NULL DEFAULT 0,
    [NonInventory] INT NOT NULL DEFAULT 0,
    [OnCostFreight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OrigSalesOrderLineID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [PricingEffectiveID] INT NOT NULL DEFAULT 0,
    [ProductCostProvisionalFlag] INT NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NOT NULL DEFAULT '',
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [PromoDiscValue] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PromotionPriceID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderLineID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [RebateUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [SpecificGravity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SupplierCreditClaimID] INT NOT NULL DEFAULT 0,
    [SystemPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tint] NVARCHAR(255) NOT NULL DEFAULT '',
    [TotalVolumeEntered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalVolume] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalWeightEntered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalWeight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPriceDiscPerc] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPriceInclTax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [VolumeUOMID] INT NOT NULL DEFAULT 0,
    [VoucherID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [FMS_InvoiceHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [InvoiceNo] NVARCHAR(50) NULL,
    [DateField1] DATETIME NULL,
    [DateField2] DATETIME NULL,
    [DateField3] DATETIME NULL,
    [InvoiceUpdated] INT NOT NULL DEFAULT 0,
    [InvoicePrintedFlag] INT NOT NULL DEFAULT 0,
    [IsDistributed] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [TaxReported] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [InvoiceMinimum] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CancelledUserID] INT NOT NULL DEFAULT 0,
    [CancelledDate] DATETIME NULL,
    [CancelReasonID] INT NOT NULL DEFAULT 0,
    [ReplacementDetailID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [InvoiceRunID] INT NOT NULL DEFAULT 0,
    [Type_InvCred] INT NOT NULL DEFAULT 0,
    [CreditNotesInvoiceID] INT NOT NULL DEFAULT 0,
    [CustID] INT NOT NULL DEFAULT 0,
    [CustCode] NVARCHAR(255) NULL,
    [CustName] NVARCHAR(255) NULL,
    [CustContact] NVARCHAR(255) NULL,
    [CustAddrID] INT NOT NULL DEFAULT 0,
    [SenderID] INT NOT NULL DEFAULT 0,
    [SenderAddrID] INT NOT NULL DEFAULT 0,
    [SenderCode] NVARCHAR(255) NULL,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReceiverAddrID] INT NOT NULL DEFAULT 0,
    [ReceiverCode] NVARCHAR(255) NULL,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtras] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ConsolidateInv] INT NOT NULL DEFAULT 0,
    [PrintingLayoutID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(4000) NULL,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [TextField4] NVARCHAR(MAX) NULL,
    [TextField5] NVARCHAR(255) NULL,
    [TextField6] NVARCHAR(255) NULL,
    [TextField7] NVARCHAR(255) NULL,
    [TextField8] NVARCHAR(255) NULL,
    [TextField9] NVARCHAR(255) NULL,
    [TextField10] NVARCHAR(255) NULL,
    [TextField11] NVARCHAR(255) NULL,
    [TextField12] NVARCHAR(255) NULL,
    [TextField13] NVARCHAR(255) NULL,
    [TextField14] NVARCHAR(255) NULL,
    [TextField15] NVARCHAR(255) NULL,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField3] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField4] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField5] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField6] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField7] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField8] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField9] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField10] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [FlagField3] INT NOT NULL DEFAULT 0,
    [WasExported] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [FMS_InvoiceLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [InvoiceHeaderID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LineID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(4000) NULL,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [TextField4] NVARCHAR(MAX) NULL,
    [TextField5] NVARCHAR(255) NULL,
    [TextField6] NVARCHAR(255) NULL,
    [TextField7] NVARCHAR(255) NULL,
    [TextField8] NVARCHAR(255) NULL,
    [TextField9] NVARCHAR(255) NULL,
    [TextField10] NVARCHAR(255) NULL,
    [TextField11] NVARCHAR(255) NULL,
    [TextField12] NVARCHAR(255) NULL,
    [TextField13] NVARCHAR(255) NULL,
    [TextField14] NVARCHAR(255) NULL,
    [TextField15] NVARCHAR(255) NULL,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField3] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField4] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField5] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField6] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField7] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField8] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField9] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField10] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [FlagField3] INT NOT NULL DEFAULT 0,
    [DateField1] DATETIME NULL,
    [DateField2] DATETIME NULL
)
GO
CREATE TABLE [FMS_InvoiceDistribution] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [InvoiceHeaderID] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ForeignAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Stocktake] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Description] NVARCHAR(255) NULL,
    [SnapshotNo] NVARCHAR(50) NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [AreaID] INT NOT NULL DEFAULT 0,
    [BinLocationID_From] INT NOT NULL DEFAULT 0,
    [BinLocationID_To] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ReportGroupID] INT NOT NULL DEFAULT 0,
    [StocktakeStatusID] INT NOT NULL DEFAULT 0,
    [Printed] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [DateCreated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [OnlyOwnStock] INT NOT NULL DEFAULT 0,
    [NoTransUntilDate] DATETIME NULL,
    [EndOfMonthFlag] INT NOT NULL DEFAULT 0,
    [ExcludeAlreadyCounted] INT NOT NULL DEFAULT 0,
    [AisleFrom] INT NOT NULL DEFAULT 0,
    [AisleTo] INT NOT NULL DEFAULT 0,
    [ExcludeFinishedStock] INT NOT NULL DEFAULT 0,
    [CycleCountID] INT NOT NULL DEFAULT 0,
    [GradedStockCountEnum] INT NOT NULL DEFAULT 0,
    [IsFullWarehouseStocktake] INT NOT NULL DEFAULT 0,
    [IsFullWarehouseByPrincipal] INT NOT NULL DEFAULT 0,
    [GradeID] INT NOT NULL DEFAULT 0,
    [ZeroStockFlag] INT NOT NULL DEFAULT 0,
    [ZeroStockSinceDate] DATETIME NULL
)
GO

CREATE TABLE [StocktakeLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StocktakeID] INT NOT NULL DEFAULT 0,
    [WHBatchBinID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(50) NOT NULL DEFAULT '',
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CountQty] DECIMAL(18,6) NULL,
    [ReservedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PageNo] INT NOT NULL DEFAULT 0,
    [LineNo] INT NOT NULL DEFAULT 0,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [JobID] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [PreCounted] INT NOT NULL DEFAULT 0,
    [WIPQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [LineNotes] NVARCHAR(MAX) NULL,
    [ManualReason] NVARCHAR(MAX) NULL,
    [ProductCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OrigBinLocationID] INT NOT NULL DEFAULT 0,
    [LooseStockQty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [StocktakeLineCount] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StocktakeID] INT NOT NULL DEFAULT 0,
    [StocktakeLineID] INT NOT NULL DEFAULT 0,
    [CountQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UOMID] INT NOT NULL DEFAULT 0,
    [EnteredQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL
)
GO

CREATE TABLE [StocktakeProduct] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StocktakeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_Package] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PalletNo] NVARCHAR(50) NULL,
    [IsDespatched] INT NOT NULL DEFAULT 0,
    [IsReserved] INT NOT NULL DEFAULT 0,
    [InStocktake] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [IncludeSlipsheet] INT NOT NULL DEFAULT 0,
    [Barcode] NVARCHAR(255) NULL,
    [PackageNumberID] INT NOT NULL DEFAULT 0,
    [PalletTypeID] INT NOT NULL DEFAULT 0,
    [PackageTypeEnum] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [StoreReceiverID] INT NOT NULL DEFAULT 0,
    [IsChildPackage] INT NOT NULL DEFAULT 0,
    [IsPrinted] INT NOT NULL DEFAULT 0,
    [NotForStorageFlag] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateDespatched] DATETIME NULL,
    [DespatchedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO

CREATE TABLE [FML_BatchCard] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchNumber] NVARCHAR(20) NULL, [FormulaID] INT NULL, [ProcedureID] INT NULL, [FMWorkCentreID] INT NULL,
    [EnteredDate] DATETIME NULL, [EnteredByID] INT NULL, [ScheduledDate] DATETIME NULL, [ScheduledEndDate] DATETIME NULL,
    [Quantity] FLOAT NULL, [UOMID] INT NULL, [Labelling] NVARCHAR(MAX) NULL, [Packaging] NVARCHAR(MAX) NULL, [Notes] NVARCHAR(MAX) NULL,
    [Active] INT NULL, [LastUpdated] DATETIME NULL, [LastUserID] INT NULL, [StartBatchTime] DATETIME NULL, [FinishBatchTime] DATETIME NULL,
    [Hours] FLOAT NULL, [OverheadHours] FLOAT NULL, [PercYield] FLOAT NULL, [ConformFlag] INT NULL, [QCSpecGravity] FLOAT NULL,
    [QCDateTested] DATETIME NULL, [StatusID] INT NULL, [PrintVersion] INT NULL, [CompletedPrintFlag] INT NULL, [CompletionDate] DATETIME NULL,
    [TestedByID] INT NULL, [ReviewedByID] INT NULL, [IssuedDate] DATETIME NULL, [WarehouseID] INT NULL, [MasterBatchID] INT NULL,
    [QtyCompleted] DECIMAL(18,4) NULL, [ProductID] INT NULL, [TotalLabourCost] DECIMAL(18,4) NULL, [TotalMaterialCost] DECIMAL(18,4) NULL,
    [TotalOverheadCost] DECIMAL(18,4) NULL, [TotalPackagingCost] DECIMAL(18,4) NULL, [FormulaQty] DECIMAL(18,4) NULL,
    [ParentBatchCardID] INT NULL, [TopMostBatchCardID] INT NULL, [ActivePickJobID] INT NULL, [PickedQty] FLOAT NULL,
    [TargetAmount] DECIMAL(18,4) NULL, [TargetUOMID] INT NULL, [MultipleProdFlag] INT NULL, [EstDueDate] DATETIME NULL
)
GO

CREATE TABLE [FML_BatchCardHistory] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LogWhen] DATETIME NULL, [ActionType] INT NULL, [UserID] INT NULL, [BatchCardID] INT NULL
)
GO
-- The batches (serial/batch, dates, grade, bin) a sales order line takes its stock from, in line and stock units.
CREATE TABLE [SalesOrderBatchDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [SalesOrderLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatchID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(50) NOT NULL DEFAULT '',
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [MfgDate] DATETIME NULL,
    [ProdWHBatchBinID] INT NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [QtyPicked] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PickedFlag] INT NOT NULL DEFAULT 0,
    [ScannedFlag] INT NOT NULL DEFAULT 0,
    [SOHUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
-- One row per product recently ordered, with the warehouse it was ordered from.
CREATE TABLE [WMS_RecentOrderedProd] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FML_BatchPickJob] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickNumber] NVARCHAR(50) NULL,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [PickDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [PickQty] FLOAT NOT NULL DEFAULT 0,
    [OutstandingFlag] INT NOT NULL DEFAULT 0,
    [IssueNo] INT NOT NULL DEFAULT 0,
    [IsReversalFlag] INT NOT NULL DEFAULT 0
)
GO
-- The extra charges (freight, handling, ...: a Param ID) of a sales order, with their discount, tax and totals.
CREATE TABLE [SalesOrderExtraCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargeTaxID] INT NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalChargeTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscPercent] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NetTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OnCostTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ManualOverride] INT NOT NULL DEFAULT 0
)
GO
-- The packages (WMS_Package) reserved for or despatched on a sales order.
CREATE TABLE [SalesOrderPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [CreatedAfterDespatch] INT NOT NULL DEFAULT 0
)
GO
-- Pallets exchanged on a document (ReferenceTypeID an ePalletTrackingReferenceType, ReferenceID the document's ID).
CREATE TABLE [WMS_PalletTracking] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [PalletTypeID] INT NOT NULL DEFAULT 0,
    [PalletTransferNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [QtyIn] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [QtyOut] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [QtyExchange] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- Purchase order lines (clsPurchaseOrderLine), each line's batches (clsPurchaseOrderBatchDetail), lab tests,
-- answers and extra charges; quantities in the line's unit (Qty*) and in stock units (SOHQty*).
CREATE TABLE [PurchaseOrderLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LineNumber] NVARCHAR(255) NULL,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyBackOrder] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OriginalDate] DATETIME NULL,
    [ShippingDate] DATETIME NULL,
    [LineStatusID] INT NOT NULL DEFAULT 0,
    [ETADate] DATETIME NULL,
    [PurchaseCategoryID] INT NOT NULL DEFAULT 0,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [ManufactJobID] INT NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OrigUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL,
    [OrigPurchaseOrderLineID] INT NOT NULL DEFAULT 0,
    [LineExtendedCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExciseID] INT NOT NULL DEFAULT 0,
    [ExciseUnit] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExciseRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NULL,
    [JobExtMovementID] INT NOT NULL DEFAULT 0,
    [LocalUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LocalExtendedCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ManualPrice] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [PromotionPriceID] INT NOT NULL DEFAULT 0,
    [PurchaseRequestLineID] INT NOT NULL DEFAULT 0,
    [PromoDiscValue] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CurrentStockOnHand] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ServiceJobID] INT NOT NULL DEFAULT 0,
    [LocalLandedUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [ImportDutyPct] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PurchaseFreightPct] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ImportDutyAmtLocal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PurchaseFreightAmtLocal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SpecialPriceFlag] INT NOT NULL DEFAULT 0,
    [DiscountAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscountPerc] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscountedUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [WarehouseStockOnHand] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [PurchaseOrderBatchDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderLineID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyBackOrder] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PDAQtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL
)
GO
CREATE TABLE [PurchaseOrderLabTest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderLineID] INT NOT NULL DEFAULT 0,
    [TestID] INT NOT NULL DEFAULT 0,
    [PurchaseCategoryID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyBackOrder] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExtCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ManualPrice] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL
)
GO
CREATE TABLE [PurchaseOrderAnswer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderBatchDetailID] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0,
    [NumericAnswer] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TextAnswer] NVARCHAR(255) NULL
)
GO
CREATE TABLE [PurchaseOrderExtraCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargePriority] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LocalChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTaxID] INT NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NULL,
    [ManualOverride] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0
)
GO
-- The purchase order statuses (NumField1 and Value hold ePurchaseOrderStatus: callers look them up by either).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_STATUS', 'ENT', 'Entered', 1, '1')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_STATUS', 'CRE', 'Created', 6, '6')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_STATUS', 'AUT', 'Authorised', 4, '4')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_STATUS', 'REC', 'Receipted', 2, '2')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_STATUS', 'CAN', 'Cancelled', 3, '3')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_STATUS', 'FCST', 'Forecast', 5, '5')
GO

CREATE TABLE [FML_BatchCardLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NULL, [ProductID] INT NULL, [MixName] NVARCHAR(100) NULL, [StdQuantity] DECIMAL(18,4) NULL, [ActualQuantity] DECIMAL(18,4) NULL,
    [UOMID] INT NULL, [SOHStdQuantity] DECIMAL(18,4) NULL, [SOHActualQty] DECIMAL(18,4) NULL, [SOHStdQtyCompleted] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsPackaging] INT NULL, [IsPrePack] INT NULL, [Notes] NVARCHAR(MAX) NULL, [ProductCost] DECIMAL(18,4) NULL,
    [TargetAmount] DECIMAL(18,4) NULL, [TargetUOMID] INT NULL, [Wastage] DECIMAL(18,4) NULL
)
GO

CREATE TABLE [FML_BatchCardMaterial] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NULL, [LineType] INT NULL, [Notes] NVARCHAR(MAX) NULL, [ProductCost] DECIMAL(18,4) NULL, [ProductID] INT NULL,
    [Quantity] FLOAT NULL, [SOHQuantity] FLOAT NULL, [UOMID] INT NULL
)
GO

CREATE TABLE [FML_BatchCardProcLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NULL, [BlockText] NVARCHAR(MAX) NULL, [CommentID] INT NULL, [Description] NVARCHAR(MAX) NULL, [LineNumber] INT NULL,
    [LineTypeID] INT NULL, [ProductID] INT NULL, [Quantity] FLOAT NULL
)
GO

CREATE TABLE [FML_BatchCardPartsUsed] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NULL, [ProductID] INT NULL, [SerialBatch] NVARCHAR(50) NULL, [GradeID] INT NULL, [UOMID] INT NULL, [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL, [MixName] NVARCHAR(100) NULL, [UsedQty] DECIMAL(18,4) NULL, [PickedQty] DECIMAL(18,4) NULL, [IssueNo] INT NULL
)
GO

CREATE TABLE [FML_BatchCardCompletion] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NULL, [ProductID] INT NULL, [WarehouseID] INT NULL, [EstimatedQty] DECIMAL(18,4) NULL, [ActualQty] DECIMAL(18,4) NULL,
    [CompletionDate] DATETIME NULL, [GradeID] INT NULL, [IsReversed] INT NULL, [PackageDetailImportID] INT NULL, [PackageNumberID] INT NULL,
    [ProductCost] DECIMAL(18,4) NULL, [ReverseCompletionID] INT NULL, [SerialBatch] NVARCHAR(50) NULL, [ShiftID] INT NULL, [UOMID] INT NULL,
    [UseByDate] DATETIME NULL, [WorkCentreID] INT NULL, [MfgDate] DATETIME NULL
)
GO

CREATE TABLE [WMS_PalletLoad] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LoadNo] NVARCHAR(20) NULL,
    [EnteredDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [NumPallets] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [isToExport] INT NOT NULL DEFAULT 0,
    [isExported] INT NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_PalletLoadLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PalletLoadID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [SalesOrderLineID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CashReceiptsHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReceiptNo] NVARCHAR(255) NULL,
    [FolioNo] NVARCHAR(255) NULL,
    [ReceiptDate] DATETIME NULL,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [ParentFlag] INT NOT NULL DEFAULT 0,
    [PaymentReference] NVARCHAR(255) NULL,
    [PaymentMethodID] INT NOT NULL DEFAULT 0,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SettlementDiscount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsPercentageDiscount] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [DDChequeReferenceNo] NVARCHAR(255) NULL,
    [DDChequeBank] NVARCHAR(255) NULL,
    [DDChequeBSB_Branch] NVARCHAR(255) NULL,
    [DDPayeeName] NVARCHAR(255) NULL,
    [CreditCardTypeID] INT NOT NULL DEFAULT 0,
    [CreditCardNo] NVARCHAR(255) NULL,
    [CreditCardNameOnCard] NVARCHAR(255) NULL,
    [CreditCardExpiryDate] DATETIME NULL,
    [IsDistributed] INT NOT NULL DEFAULT 0,
    [UnallocatedCash] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UnallocatedDiscount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UnallocatedAdjustment] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BatchReferenceNo] NVARCHAR(255) NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [ReconciliatedFlag] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [AutoCalculateFlag] INT NOT NULL DEFAULT 0,
    [VoucherID] INT NOT NULL DEFAULT 0,
    [ProFormaInvoiceID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChangeGiven] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [AfterpayOrderNo] NVARCHAR(255) NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [BankDepositID] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [FMS_CashReceiptsLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CashReceiptsHeaderID] INT NOT NULL DEFAULT 0,
    [DocRefTypeID] INT NOT NULL DEFAULT 0,
    [DocRefID] INT NOT NULL DEFAULT 0,
    [AmountPaid] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscountAllowed] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WithholdingTaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Adjustments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [FMS_CashReceiptSubLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CashReceiptsHeaderID] INT NOT NULL DEFAULT 0,
    [DocumentRefID] INT NOT NULL DEFAULT 0,
    [DocumentType] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscountAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(4000) NULL
)
GO
CREATE TABLE [FMS_DebtorTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TransactionTypeID] INT NOT NULL DEFAULT 0,
    [DocumentTypeID] INT NOT NULL DEFAULT 0,
    [DocumentReferenceID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [OriginalDate] DATETIME NULL,
    [RecordDate] DATETIME NULL,
    [TransactionDate] DATETIME NULL,
    [TransactionAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DueDate] DATETIME NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [OriginalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OpeningBalanceAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ClosingBalanceAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PaymentTypeID] INT NOT NULL DEFAULT 0,
    [PaymentReferenceID] INT NOT NULL DEFAULT 0,
    [GLPeriodID_FullyPaid_Allocated] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL,
    [AutoAllocation] INT NOT NULL DEFAULT 0,
    [HideOnStatement] INT NOT NULL DEFAULT 0,
    [ShownOnStatement] INT NOT NULL DEFAULT 0,
    [IsReversed] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_WithholdingTax] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RefType] INT NOT NULL DEFAULT 0,
    [RefID] INT NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WTAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PaymentAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_PaymentAdjustments] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceType] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [AdjustmentTypeID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Additional] INT NOT NULL DEFAULT 0
)
GO
-- A customer's own code and description for a product.
CREATE TABLE [WMS_CustomerProduct] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductCode] NVARCHAR(255) NOT NULL DEFAULT '',
    [ProductDescription] NVARCHAR(255) NOT NULL DEFAULT '',
    [Active] INT NOT NULL DEFAULT 1,
    [Comments] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL
)
GO
-- Senders and receivers of goods (a line may be for one of them); what sales order lines read, their debtor and
-- creditor, and the delivery run and drop sequence that auto manifesting reads.
CREATE TABLE [SenderReceiver] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NOT NULL DEFAULT '',
    [Name] NVARCHAR(255) NOT NULL DEFAULT '',
    [ContactPerson] NVARCHAR(255) NOT NULL DEFAULT '',
    [Notes] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [AddressID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [DebtorDefault] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [CreditorDefault] INT NOT NULL DEFAULT 0,
    [PickupDeliveryAreaID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL,
    [SalesManID] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [DealerID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [DropSequence] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [FreightTypeID] INT NOT NULL DEFAULT 0,
    [PreDeliveryConfirmation] INT NOT NULL DEFAULT 0,
    [SalesWarehouseID] INT NOT NULL DEFAULT 0,
    [MergeBackOrdersFlag] INT NOT NULL DEFAULT 0,
    [SubcontractorChargeAccountID] INT NOT NULL DEFAULT 0,
    [SubcontractorCalculationAccountID] INT NOT NULL DEFAULT 0,
    [SenderReceiverGroupID] INT NOT NULL DEFAULT 0,
    [DirectDeliveryFlag] INT NOT NULL DEFAULT 0,
    [ConsignmentPickupOptionID] INT NOT NULL DEFAULT 0,
    [VendorNumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [ExciseDoesNotApply] INT NOT NULL DEFAULT 0,
    [SpecialInstructions] NVARCHAR(MAX) NULL,
    [HandUnloadFlag] INT NOT NULL DEFAULT 0,
    [TailLiftFlag] INT NOT NULL DEFAULT 0,
    [DangerousGoodsFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_BankDeposit] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DepositNo] NVARCHAR(50) NULL,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [WhenCreated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [ReceiptDate] DATETIME NULL,
    [PaymentTypeID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [IsReconciled] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_BankReconciliation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FolioNo] NVARCHAR(50) NULL,
    [ReconciliationNo] NVARCHAR(50) NULL,
    [StatementNo] NVARCHAR(50) NULL,
    [StatementDate] DATETIME NULL,
    [OpeningBalance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ClosingBalance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [CreatedByUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedByUserID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [OpeningDate] DATETIME NULL,
    [BankDeposits] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BankWithdrawals] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_BankReconciliation_Detail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BankReconciliationID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [StatementDate] DATETIME NULL
)
GO
CREATE TABLE [FMS_ChequeRegister] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PresentedDate] DATETIME NULL,
    [ChequeNo] NVARCHAR(50) NULL,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [ChequeDate] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [StatusChangedBy] INT NOT NULL DEFAULT 0,
    [WrittenBy] INT NOT NULL DEFAULT 0,
    [WrittenTxnDate] DATETIME NULL,
    [CreatedDate] DATETIME NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [ChequeRunID] INT NOT NULL DEFAULT 0,
    [ChequeTypeID] INT NOT NULL DEFAULT 0,
    [PromptPaymentID] INT NOT NULL DEFAULT 0,
    [RemittanceNotPrint] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorPaymentsHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChequeID] INT NOT NULL DEFAULT 0,
    [ReconciliatedFlag] INT NOT NULL DEFAULT 0,
    [CreditReconcileFlag] INT NOT NULL DEFAULT 0,
    [PaymentNo] NVARCHAR(50) NULL,
    [FolioNo] NVARCHAR(50) NULL,
    [PaymentDate] DATETIME NULL,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [PaymentReference] NVARCHAR(255) NULL,
    [PaymentMethodID] INT NOT NULL DEFAULT 0,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [BulkPaymentID] INT NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [IsDistributed] INT NOT NULL DEFAULT 0,
    [UnallocatedCash] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UnallocatedAdjustment] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BatchReferenceNo] NVARCHAR(255) NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [AutoCalculateFlag] INT NOT NULL DEFAULT 0,
    [RemittancePrinted] INT NOT NULL DEFAULT 0,
    [VoucherPrinted] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
-- A creditor payment's lines: each pays AmountPaid off one document (DocRefTypeID, DocRefID).
CREATE TABLE [FMS_CreditorPaymentsLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorPaymentsHeaderID] INT NOT NULL DEFAULT 0,
    [DocRefTypeID] INT NOT NULL DEFAULT 0,
    [DocRefID] INT NOT NULL DEFAULT 0,
    [AmountPaid] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [WithholdingTaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Adjustments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PaymentReference] NVARCHAR(255) NULL
)
GO
-- The creditors' ledger: each posting against a document, with its running opening and closing balance.
CREATE TABLE [FMS_CreditorTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TransactionTypeID] INT NOT NULL DEFAULT 0,
    [DocumentTypeID] INT NOT NULL DEFAULT 0,
    [DocumentReferenceID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [OriginalDate] DATETIME NULL,
    [RecordDate] DATETIME NULL,
    [TransactionDate] DATETIME NULL,
    [TransactionAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DueDate] DATETIME NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [OriginalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OpeningBalanceAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ClosingBalanceAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PaymentTypeID] INT NOT NULL DEFAULT 0,
    [PaymentReferenceID] INT NOT NULL DEFAULT 0,
    [GLPeriodID_FullyPaid_Allocated] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL,
    [AutoAllocation] INT NOT NULL DEFAULT 0,
    [IsReversed] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_PromptPayment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChequeID] INT NOT NULL DEFAULT 0,
    [ReconciliatedFlag] INT NOT NULL DEFAULT 0,
    [PaymentNo] NVARCHAR(50) NULL,
    [PayeeName] NVARCHAR(255) NULL,
    [AddressID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PaymentMethodID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [PaymentRef] NVARCHAR(255) NULL,
    [PaymentDate] DATETIME NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [DoNotApplyTax] INT NOT NULL DEFAULT 0,
    [DDEFT_BankAccountName] NVARCHAR(255) NULL,
    [DDEFTBSB] NVARCHAR(50) NULL,
    [DDEFTAccountNo] NVARCHAR(50) NULL,
    [ABA_FILE_CreatedFlag] INT NOT NULL DEFAULT 0,
    [DDEFTLodgementReference] NVARCHAR(255) NULL,
    [TaxID] NVARCHAR(50) NULL,
    [CompBranch] NVARCHAR(50) NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [DepositID] INT NOT NULL DEFAULT 0,
    [DistributedFlag] INT NOT NULL DEFAULT 0
)
GO
-- The purchase order financial statuses (NumField1 holds ePurchaseOrderFinStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', 'ENT', 'Entered', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', 'PRC', 'Priced', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', 'INV', 'Invoiced', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', 'CAN', 'Cancelled', 4)
GO
-- Putaways (clsPutAway): stock moved out of a receipt bin (BinLocationID) into the bins of its batch bins; numbered
-- by the AUTO_NUMBER STOCK_PUTAWAY.
CREATE TABLE [WMS_PutAway] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PutAwayNo] NVARCHAR(255) NULL,
    [PutAwayDate] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [MfgJobID] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [SystemType] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [PrintedFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_PutAwayLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PutAwayID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [StockQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PickedQty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_PutAwayBatchBin] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PutAwayID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [StockQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PickedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [MixName] NVARCHAR(255) NULL,
    [IssueNo] INT NOT NULL DEFAULT 0
)
GO
-- The contents of a package ([WMS_Package]).
CREATE TABLE [WMS_PackageLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PackageID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OrigQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChildPackageID] INT NOT NULL DEFAULT 0
)
GO
-- The putaway statuses (NumField1 holds ePutawayStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', 'ISS', 'Issued', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', 'CAN', 'Cancelled', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', 'ACT', 'Actioned', 3)
GO
CREATE TABLE [TimeZone] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [TimeZoneID] NVARCHAR(100) NULL,
    [Offset] FLOAT NOT NULL DEFAULT 0,
    [DSTUsedFlag] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [TimeZoneDSTDate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TimeZoneID] INT NOT NULL DEFAULT 0,
    [StartDate] DATETIME NULL,
    [EndDate] DATETIME NULL
)
GO
CREATE TABLE [TMS_WorkDiary] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DriverID] INT NOT NULL DEFAULT 0,
    [CasualName] NVARCHAR(100) NULL,
    [DiaryDate] DATETIME NULL,
    [SecurityNo] NVARCHAR(50) NULL,
    [BookStateID] INT NOT NULL DEFAULT 0,
    [TimeZoneID] INT NOT NULL DEFAULT 0,
    [DepotID] INT NOT NULL DEFAULT 0,
    [BFMFlag] INT NOT NULL DEFAULT 0,
    [PreTripCheckFlag] INT NOT NULL DEFAULT 0,
    [CheckTime] DATETIME NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [TotalWorkHours] FLOAT NOT NULL DEFAULT 0,
    [TotalRestHours] FLOAT NOT NULL DEFAULT 0,
    [TotalNightHours] FLOAT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [BreachFlag] INT NOT NULL DEFAULT 0,
    [CompBreachFlag] INT NOT NULL DEFAULT 0,
    [HasValidated] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_WorkDiaryLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WorkDiaryID] INT NOT NULL DEFAULT 0,
    [LineTime] DATETIME NULL,
    [Location] NVARCHAR(255) NULL,
    [Odometer] FLOAT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [RegistrationNo] NVARCHAR(50) NULL,
    [TripPlanID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [WorkingFlag] INT NOT NULL DEFAULT 0,
    [BreachFlag] INT NOT NULL DEFAULT 0,
    [CompBreachFlag] INT NOT NULL DEFAULT 0,
    [RuleID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [PreTripAnswerID] INT NOT NULL DEFAULT 0,
    [NonCompReasonID] INT NOT NULL DEFAULT 0,
    [GPSWorkingFlag] INT NOT NULL DEFAULT 0,
    [GPSLocation] NVARCHAR(255) NULL,
    [GPSOdometer] FLOAT NOT NULL DEFAULT 0,
    [ManualEditFlag] INT NOT NULL DEFAULT 0,
    [GPSLineStartTime] DATETIME NULL,
    [GPSLineEndTime] DATETIME NULL,
    [GPSLineType] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_PreTripAnswer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [AnswerTime] DATETIME NULL,
    [VehicleTypeID] INT NOT NULL DEFAULT 0,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [SignatureImage] VARBINARY(MAX) NULL
)
GO
CREATE TABLE [TMS_PreTripAnswerLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LineNo] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0,
    [AnswerValue] INT NOT NULL DEFAULT 0,
    [PreTripAnswerID] INT NOT NULL DEFAULT 0,
    [GPSAnswerValue] NVARCHAR(50) NULL,
    [ManualEditFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_TripPlanActLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TripPlanID] INT NOT NULL DEFAULT 0,
    [LineTime] DATETIME NULL,
    [CompliesFlag] INT NOT NULL DEFAULT 1,
    [CompCompliesFlag] INT NOT NULL DEFAULT 1,
    [BreachTime] DATETIME NULL,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [RuleID] INT NOT NULL DEFAULT 0,
    [Location] NVARCHAR(255) NULL,
    [BreakTypeID] INT NOT NULL DEFAULT 0,
    [BreakLength] FLOAT NOT NULL DEFAULT 0,
    [Odometer] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [PreTripAnswerID] INT NOT NULL DEFAULT 0
)
GO
-- Creditor (supplier) invoices (clsCreditorInvoice): numbered by the AUTO_NUMBER CREDITOR_INVOICE (and its kin
-- by AdjustNoteFlag) when _AutoInvoiceNo; their GL distributions and linked containers.
CREATE TABLE [FMS_CreditorInvoice] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [InvoiceNo] NVARCHAR(50) NULL,
    [InvoiceRef] NVARCHAR(255) NULL,
    [AdjustNoteFlag] INT NOT NULL DEFAULT 0,
    [AdjustNoteInvoiceID] INT NOT NULL DEFAULT 0,
    [InvoiceUpdated] INT NOT NULL DEFAULT 0,
    [IsDistributed] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [BasCategoryID] INT NOT NULL DEFAULT 0,
    [DocReferenceID] INT NOT NULL DEFAULT 0,
    [DocReferenceTypeID] INT NOT NULL DEFAULT 0,
    [GrossAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Discount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NettAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BasGSTFreeAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(4000) NULL,
    [InvoiceDoc] NVARCHAR(255) NULL,
    [Reference] NVARCHAR(255) NULL,
    [InvoiceDate] DATETIME NULL,
    [DueDate] DATETIME NULL,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [FlagField3] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [RecipientCreated] INT NOT NULL DEFAULT 0,
    [ReconciliatedFlag] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderNo_FreeText] NVARCHAR(255) NULL,
    [PurchaseCreditID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [DoNotBackCalcTax] INT NOT NULL DEFAULT 0,
    [InvoicePrinted] INT NOT NULL DEFAULT 0,
    [DoNotApplyTax] INT NOT NULL DEFAULT 0,
    [PaymentApprovedFlag] INT NOT NULL DEFAULT 0,
    [ApprovedByID] INT NOT NULL DEFAULT 0,
    [WhenApproved] DATETIME NULL,
    [IsNegativeGSTFree] INT NOT NULL DEFAULT 0,
    [PaymentHoldID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [WasExported] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorInvoiceDist] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorInvoiceID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ForeignAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [TaxInclAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorInvoiceContainer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorInvoiceID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ContainerNo] NVARCHAR(255) NULL
)
GO
-- The invoice statuses (NumField1 holds eInvoiceStatus); clsInvoiceStatus keeps their IDs for the whole process.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', 'ENT', 'Entered', 0)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', 'UPD', 'Updated', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', 'DIS', 'Distributed', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', 'CAN', 'Cancelled', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', 'RES', 'Reserved', 4)
GO

CREATE TABLE [FML_FMWorkCentre] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FormulaID] INT NULL, [WorkCentreID] INT NULL, [MinQuantity] FLOAT NULL, [MaxQuantity] FLOAT NULL,
    [DefaultQuantity] FLOAT NULL, [Active] INT NULL, [Lastupdated] DATETIME NULL, [LastUserID] INT NULL,
    [IsDefault] INT NULL, [CapacityUOMID] INT NULL
)
GO

CREATE TABLE [FML_ProcedureFinProduct] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProcedureID] INT NULL, [ProductID] INT NULL, [LabourHours] FLOAT NULL, [OverheadHours] FLOAT NULL,
    [NumberOfPersons] FLOAT NULL, [UnitsPerHour] FLOAT NULL, [UnitsPerShift] FLOAT NULL
)
GO

CREATE TABLE [UnavailableDates] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NULL, [DateDayUnavail] DATETIME NULL, [WorkCentreID] INT NULL, [ShiftID] INT NULL,
    [UnavailReasonID] INT NULL, [PercentDayUnavail] FLOAT NULL, [EnteredByID] INT NULL, [EnteredDate] DATETIME NULL,
    [LastUserID] INT NULL, [LastUpdated] DATETIME NULL, [Active] INT NULL, [TypeID] INT NULL,
    [SenderDepotID] INT NULL, [ReceiverDepotID] INT NULL, [DebtorID] INT NULL, [SenderReceiverID] INT NULL
)
GO

CREATE TABLE [FML_BatchCardPlan] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchPlanHeaderID] INT NULL, [WarehouseID] INT NULL, [TopMostMasterBatchID] INT NULL, [DependencyDepth] INT NULL,
    [BatchCardID] INT NULL, [WorkCentreID] INT NULL, [ShiftID] INT NULL, [BatchDateTime] DATETIME NULL,
    [ShiftStartDate] DATETIME NULL, [DurationHours] FLOAT NULL, [Quantity] FLOAT NULL, [UOMID] INT NULL
)
GO
CREATE TABLE [CustomerOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [BackOrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderDate] DATETIME NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [Reference] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerPickupFlag] INT NOT NULL DEFAULT 0,
    [DestinationID] INT NOT NULL DEFAULT 0,
    [DestinationManAddress] INT NOT NULL DEFAULT 0,
    [DestinationName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAddressID] INT NOT NULL DEFAULT 0,
    [DestinationContactName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationTelephoneNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAreaID] INT NOT NULL DEFAULT 0,
    [DeliveryFlag] INT NOT NULL DEFAULT 0,
    [DeliveryDate] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [DispatchBinID] INT NOT NULL DEFAULT 0,
    [OperationalStatusID] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderPrinted] INT NOT NULL DEFAULT 0,
    [DespatchDockedPrinted] INT NOT NULL DEFAULT 0,
    [AllowPartialBackorders] INT NOT NULL DEFAULT 0,
    [Operator] NVARCHAR(255) NOT NULL DEFAULT '',
    [SubTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalExtraCharges] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NOT NULL DEFAULT '',
    [UserDefined1] NVARCHAR(255) NOT NULL DEFAULT '',
    [UserDefined2] NVARCHAR(255) NOT NULL DEFAULT '',
    [UserDefined3] NVARCHAR(255) NOT NULL DEFAULT '',
    [UserDefined4] NVARCHAR(255) NOT NULL DEFAULT '',
    [LastUpdated] DATETIME NULL,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [ConsignmentReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [DespatchDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [OrderImported] INT NOT NULL DEFAULT 0,
    [DeliveryRequired] INT NOT NULL DEFAULT 0,
    [IsImported] INT NOT NULL DEFAULT 0,
    [BulkPickSlipID] INT NOT NULL DEFAULT 0,
    [ExternalOrderType] NVARCHAR(255) NOT NULL DEFAULT '',
    [ExternalInvoiceStatus] NVARCHAR(255) NOT NULL DEFAULT '',
    [JobReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [PickedByUserID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [CustomerDocRef] NVARCHAR(255) NOT NULL DEFAULT '',
    [ConfirmationFileTypeID] INT NOT NULL DEFAULT 0,
    [AllItemsScanned] INT NOT NULL DEFAULT 0,
    [ImportFileName] NVARCHAR(255) NOT NULL DEFAULT '',
    [GradedStockOnly] INT NOT NULL DEFAULT 0,
    [GradeID] INT NOT NULL DEFAULT 0,
    [EDIPODResponseRequired] INT NOT NULL DEFAULT 0,
    [EDIPODResponseSent] INT NOT NULL DEFAULT 0,
    [PickSlipPrintCount] INT NOT NULL DEFAULT 0,
    [DespatchPrintCount] INT NOT NULL DEFAULT 0,
    [SpecialRequirements] INT NOT NULL DEFAULT 0,
    [ReleaseForPicking] INT NOT NULL DEFAULT 0,
    [WasPicked] INT NOT NULL DEFAULT 0,
    [OriginalDeliveryDate] DATETIME NULL,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [SubcontractorChargeAccountID] INT NOT NULL DEFAULT 0,
    [SubcontractorCalcAccountID] INT NOT NULL DEFAULT 0,
    [ConsignmentDebtorID] INT NOT NULL DEFAULT 0,
    [OrderExportedFlag] INT NOT NULL DEFAULT 0,
    [NeedsReAllocationFlag] INT NOT NULL DEFAULT 0,
    [EDIResponsePrincipalWH] NVARCHAR(255) NOT NULL DEFAULT '',
    [PickDateWanted] DATETIME NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [CarrierID] INT NOT NULL DEFAULT 0,
    [TrackingNumber] NVARCHAR(255) NOT NULL DEFAULT ''
)
GO
CREATE TABLE [CustomerOrderLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [LineTypeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BackOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineCompleted] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargingMethodID] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FixedChargeAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargingUOMID] INT NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Discount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NOT NULL DEFAULT '',
    [InvoiceLineID] INT NOT NULL DEFAULT 0,
    [ConsolidPickingSlipID] INT NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscPercentage] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscountAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TransactionRequestID] INT NOT NULL DEFAULT 0,
    [OrderedBarcode] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderedPackQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ShortStockFlag] INT NOT NULL DEFAULT 0,
    [PickedByUserID] INT NOT NULL DEFAULT 0,
    [CustomerLineRef] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerLineNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerPONumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerProductNumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerOrderedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyAllocated] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DeliberateZeroPickFlag] INT NOT NULL DEFAULT 0,
    [CustomerOrderedProductCode] NVARCHAR(255) NOT NULL DEFAULT '',
    [ManualOverride] INT NOT NULL DEFAULT 0,
    [OrigCustomerOrderLineID] INT NOT NULL DEFAULT 0,
    [RequireSlipsheet] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [CustomerOrderBatchDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [CustomerOrderLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProdWHBatchBinID] INT NOT NULL DEFAULT 0,
    [SerialBatchID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NOT NULL DEFAULT '',
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyPicked] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyAllocated] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargingUOMID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [PickedFlag] INT NOT NULL DEFAULT 0,
    [ScannedFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [CustomerOrderExtraCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NOT NULL DEFAULT '',
    [ChargePriority] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTaxID] INT NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NOT NULL DEFAULT '',
    [ManualOverride] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [AutoPopulated] INT NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] INT NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [CustomerOrderPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [CreatedAfterDespatch] INT NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ProductBatch] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DocumentType] INT NOT NULL DEFAULT 0,
    [DocumentID] INT NOT NULL DEFAULT 0,
    [DocumentLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NOT NULL DEFAULT '',
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [InStockFlag] INT NOT NULL DEFAULT 0,
    [TransactionDate] DATETIME NULL,
    [AuthorisedUserID] INT NOT NULL DEFAULT 0
)
GO


CREATE TABLE [FML_MasterBatch] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchNumber] NVARCHAR(20) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [SalesOrderLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [FormulaID] INT NOT NULL DEFAULT 0,
    [FMWorkCentreID] INT NOT NULL DEFAULT 0,
    [ScheduleStartDate] DATETIME NULL,
    [ScheduleDueDate] DATETIME NULL,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [ProcedureID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [TopMostMasterBatchID] INT NOT NULL DEFAULT 0,
    [DoNotSchedule] INT NOT NULL DEFAULT 0
)
GO
-- The GL chart: a [FMS_GL_Account] joins an account ([FMS_Account], names by language in [FMS_Account_ML]);
-- [FMS_GL_Location] the GL locations (names by language in [FMS_GL_Location_ML]).
CREATE TABLE [FMS_GL_Location] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 1,
    [LastUpdated] DATETIME NULL,
    [LocationGroupID] INT NOT NULL DEFAULT 0,
    [IsChildLocation] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_GL_Location_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [FMS_GL_Account] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GL_AccountNo] NVARCHAR(255) NULL,
    [AccountID] INT NOT NULL DEFAULT 0,
    [CostCentreID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [FMS_Account] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [AccountName] NVARCHAR(255) NULL,
    [AccountNo] NVARCHAR(255) NULL,
    [ClassificationID] INT NOT NULL DEFAULT 0,
    [AccountTypeID] INT NOT NULL DEFAULT 0,
    [DebitCreditID] INT NOT NULL DEFAULT 0,
    [IsDetailAccount] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [Position] INT NOT NULL DEFAULT 0,
    [Level] INT NOT NULL DEFAULT 0,
    [ParentCompanyID] INT NOT NULL DEFAULT 0,
    [RequiresApproval] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [FMS_Account_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FMS_AccountID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [AccountName] NVARCHAR(255) NULL,
    [AccountNo] NVARCHAR(255) NULL
)
GO
CREATE TABLE [RouteHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL
)
GO
CREATE TABLE [FleetLink] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [AuditLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SourceEnum] INT NOT NULL DEFAULT 0,
    [ActionEnum] INT NOT NULL DEFAULT 0,
    [ReferenceCode] NVARCHAR(255) NOT NULL DEFAULT '',
    [Description] NVARCHAR(4000) NOT NULL DEFAULT '',
    [SourcePCName] NVARCHAR(255) NOT NULL DEFAULT '',
    [SourceIPAddress] NVARCHAR(255) NOT NULL DEFAULT '',
    [AuditLogStandardMessageID] INT NOT NULL DEFAULT 0,
    [VersionNumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [UserID] INT NOT NULL DEFAULT 0,
    [LangID] INT NOT NULL DEFAULT 0,
    [AuditTime] DATETIME NULL
)
GO
CREATE TABLE [MFG_Job] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ActivePickJobID] INT NOT NULL DEFAULT 0,
    [ActualAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ActualHoursEntered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ActualHours] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BOMID] INT NOT NULL DEFAULT 0,
    [BudgetAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BudgetHours] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChassisID] INT NOT NULL DEFAULT 0,
    [CompletedQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CreditFinishedGoods] INT NOT NULL DEFAULT 0,
    [DateCompleted] DATETIME NULL,
    [DateEntered] DATETIME NULL,
    [DateRequired] DATETIME NULL,
    [DebitMaterial] INT NOT NULL DEFAULT 0,
    [Drawing] NVARCHAR(255) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [ExternalJobID] INT NOT NULL DEFAULT 0,
    [FGWarehouseID] INT NOT NULL DEFAULT 0,
    [JobDate] DATETIME NULL,
    [JobNumber] NVARCHAR(255) NULL,
    [LabourRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LastCompletionDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL,
    [OriginalQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OutstandingQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ParentJobID] INT NOT NULL DEFAULT 0,
    [PickedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PrintVersion] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductionSequence] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [RequestCompletionDate] DATETIME NULL,
    [RequestCompletionUserID] INT NOT NULL DEFAULT 0,
    [RequestCompletion] INT NOT NULL DEFAULT 0,
    [RequireDateRecalc] INT NOT NULL DEFAULT 0,
    [RoutingID] INT NOT NULL DEFAULT 0,
    [RunJobSequence] INT NOT NULL DEFAULT 0,
    [RunNumber] INT NOT NULL DEFAULT 0,
    [RunReference] NVARCHAR(255) NULL,
    [SalesOrderLineID] INT NOT NULL DEFAULT 0,
    [ScheduledFinishDate] DATETIME NULL,
    [ScheduledStartDate] DATETIME NULL,
    [SpecialJobFlag] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [TopMostJobID] INT NOT NULL DEFAULT 0,
    [TotalExternalProcCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalLabourCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalMaterialCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalOverheadCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UseParentWorkCentre] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [isRunReleased] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_JobProcess] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JobID] INT NOT NULL DEFAULT 0,
    [OtherBOMID] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [TopLevel] INT NOT NULL DEFAULT 0,
    [SortingPosition] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitCount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [Level] INT NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OtherBOMName] NVARCHAR(255) NULL,
    [DebitAssemblyOnly] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [IsAddedProduct] INT NOT NULL DEFAULT 0,
    [ReplaceProductID] INT NOT NULL DEFAULT 0,
    [AppliedToSubJobID] INT NOT NULL DEFAULT 0,
    [ExpectedBinID] INT NOT NULL DEFAULT 0,
    [ExpectedQtyToPick] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExpectedStockDate] DATETIME NULL,
    [ReplenIsManual] INT NOT NULL DEFAULT 0,
    [ReplenishMethodID] INT NOT NULL DEFAULT 0,
    [WastagePercentApplied] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OriginalProductID] INT NOT NULL DEFAULT 0,
    [SubstituteProductColourObjectID] INT NOT NULL DEFAULT 0,
    [ApplyProductGrainOrientation] INT NOT NULL DEFAULT 0,
    [BOMProcessID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_JobOperation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OperationNo] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [OperationDesc] NVARCHAR(255) NULL,
    [SetupHours] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FabricationHours] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ActualSetupHours] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ActualFabHours] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [JobID] INT NOT NULL DEFAULT 0,
    [BOMNodeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NULL,
    [RoutingOpID] INT NOT NULL DEFAULT 0,
    [ProcessUnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProcessTotalCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [StartDate] DATETIME NULL,
    [EndDate] DATETIME NULL,
    [ActualHours] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OperationStatusID] INT NOT NULL DEFAULT 0,
    [BlockText] NVARCHAR(255) NULL,
    [OriginalProductID] INT NOT NULL DEFAULT 0,
    [WastagePercentApplied] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MoveTo] NVARCHAR(255) NULL,
    [DrawingReference] NVARCHAR(255) NULL
)
GO
CREATE TABLE [CommonNumber] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DocNumber] NVARCHAR(255) NULL,
    [WhenGenerated] DATETIME NULL
)
GO
CREATE TABLE [CustomerOrderImportExceptions] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [CustomerOrderImportExceptionTypeID] INT NOT NULL DEFAULT 0,
    [ErrorMessage] NVARCHAR(4000) NOT NULL DEFAULT '',
    [FileName] NVARCHAR(255) NOT NULL DEFAULT '',
    [RawDataLine] NVARCHAR(4000) NOT NULL DEFAULT '',
    [IsExceptionCleared] INT NOT NULL DEFAULT 0,
    [LogWhen] DATETIME NULL
)
GO
-- Debtor journals (clsDebtorJournal): an amount put on a debtor's account, posted by clsDebtorJournalUpdate
-- into the debtors' ledger and the debtor's monthly and yearly movements.
CREATE TABLE [FMS_DebtorJournal] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JournalNo] NVARCHAR(50) NULL,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [JournalUpdated] INT NOT NULL DEFAULT 0,
    [IsDistributed] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [JournalDate] DATETIME NULL,
    [DueDate] DATETIME NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [FMS_DebtorMonthlyMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [MTDInvoices] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDCredits] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDSettlementDiscounts] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDReceipts] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDJournals] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDSales] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDAdjustments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDWithholdingTax] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_DebtorYearlyMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [GLYearID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [YTDInvoices] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDCredits] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDSettlementDiscounts] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDReceipts] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDJournals] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDSales] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDAdjustments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDWithholdingTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CurrentBalance] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- GL financial years (clsGL_Year), names by language in [FMS_GL_Year_ML].
CREATE TABLE [FMS_GL_Year] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [StartDate] DATETIME NULL,
    [EndDate] DATETIME NULL,
    [NoOfPeriods] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [UseThaiYear] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [FMS_GL_Year_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FMS_GL_YearID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL
)
GO
-- The journal statuses (NumField1: 0 Entered, 1 Cancelled, 2 Updated, 3 Distributed); clsJournalStatus keeps their IDs for the whole process.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', 'ENT', 'Entered', 0)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', 'CAN', 'Cancelled', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', 'UPD', 'Updated', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', 'DIS', 'Distributed', 3)
GO
CREATE TABLE [MFG_JobScrap] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ScrapDate] DATETIME NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [ReasonDesc] NVARCHAR(255) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [JobID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_JobExtMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JobID] INT NOT NULL DEFAULT 0,
    [OperationID] INT NOT NULL DEFAULT 0,
    [ReadyQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OffsiteQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProcessedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SurplusQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalCosts] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DateRequired] DATETIME NULL
)
GO
CREATE TABLE [MFG_JobCompleteLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CompleteDate] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [JobID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_JobPartsUsed] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JobID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [PickedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UsedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_JobVariance] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JobID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [NewProductID] INT NOT NULL DEFAULT 0,
    [DateChanged] DATETIME NULL,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [ReasonDesc] NVARCHAR(255) NULL,
    [NewQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DateRequired] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [PrintVersion] INT NOT NULL DEFAULT 0,
    [VariationType] INT NOT NULL DEFAULT 0,
    [AmountAllocated] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
-- A creditor's movements by GL period and by GL year, written when its invoices and payments are posted.
CREATE TABLE [FMS_CreditorMonthlyMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [MTDInvoices] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDCredits] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDPayments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDJournals] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDAdjustments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MTDWithholdingTax] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorYearlyMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [GLYearID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [YTDInvoices] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDCredits] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDReceipts] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDJournals] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDAdjustments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [YTDWithholdingTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CurrentBalance] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- ==== The stand-in's part: procedures the whole product shares (LogCriticalError, ...) ====
-- Functions and procedures: each CREATE FUNCTION or CREATE PROCEDURE is a batch of its own. A function is
-- scalar (RETURNS type AS BEGIN ... RETURN expr END) or inline table-valued (RETURNS TABLE AS RETURN
-- (SELECT ...)); no multi-statement table functions (RETURNS @t TABLE). A body takes its parameters as
-- variables and keeps to the T-SQL that the SQL Server stand-in runs too: DECLARE (also @t TABLE (...)),
-- SET @v = ..., SELECT @v = ... FROM ..., IF ... ELSE with BEGIN ... END, INSERT / UPDATE / DELETE / SELECT,
-- WHILE, cursors (DECLARE c CURSOR FOR ..., OPEN, FETCH NEXT ... INTO, CLOSE, DEALLOCATE), EXEC, RAISERROR and RETURN;
-- no TRY ... CATCH or transactions of its own. A SELECT @v = ... over several rows takes them in the order the
-- database reads them, whatever its ORDER BY.
-- A GetSQL_* builder that fails returns EXEC LogCriticalError 'Method' in place of its statement: running it
-- fails with an error that names the method, which the connector keeps for GetErrorException.
CREATE PROCEDURE [dbo].[LogCriticalError] @MethodName NVARCHAR(255)
AS
BEGIN
    RAISERROR('The SQL statement of %s could not be built.', 16, 1, @MethodName)
END
GO
-- ==== Transport (TMS): tables, functions, procedures and stored statements ====
-- (issue 13 writes here)
-- The True/False list (Code and NumField1 0 or 1): a new consolidated parent picks up automatically
-- when the AUTO_PICKUP consignment default holds the ID of code 1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRUEFALSE', '0', 'False', 0)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRUEFALSE', '1', 'True', 1)
GO
-- dbo.ConvertFromUTCDate: a time kept in UTC as the local time of the time zone whose ID, Offset (hours)
-- and DSTUsedFlag are given; with daylight saving used, an hour more inside one of the zone's
-- TimeZoneDSTDate periods (ends included), as clsTimeZone.GetFromUTCDate does.
CREATE FUNCTION [dbo].[ConvertFromUTCDate] (@UTCDate DATETIME, @TimeZoneID INT, @Offset FLOAT, @DSTUsedFlag INT)
RETURNS DATETIME
AS
BEGIN
    DECLARE @Hours FLOAT
    SET @Hours = @Offset
    IF @DSTUsedFlag = 1 AND EXISTS (SELECT 1 FROM [TimeZoneDSTDate] WHERE [TimeZoneID] = @TimeZoneID AND [StartDate] <= @UTCDate AND [EndDate] >= @UTCDate)
        SET @Hours = @Hours + 1
    RETURN DATEADD(MINUTE, CAST(ROUND(@Hours * 60, 0) AS INT), @UTCDate)
END
GO
-- dbo.ConcatFleetLink: the fleet numbers of a fleet link's units, in the order they were linked, as one text.
CREATE FUNCTION [dbo].[ConcatFleetLink] (@FleetLinkID INT)
RETURNS NVARCHAR(1000)
AS
BEGIN
    DECLARE @FleetNumbers NVARCHAR(1000)
    SET @FleetNumbers = ''
    SELECT @FleetNumbers = @FleetNumbers + CASE WHEN @FleetNumbers = '' THEN '' ELSE ', ' END + ISNULL([Fleet].[FleetNo], '')
    FROM [FleetLinkLine]
    INNER JOIN [Fleet] ON [Fleet].[ID] = [FleetLinkLine].[FleetID]
    WHERE [FleetLinkLine].[FleetLinkID] = @FleetLinkID
    ORDER BY [FleetLinkLine].[ID]
    RETURN @FleetNumbers
END
GO
-- dbo.ConcatManifestFleet: the fleet numbers of a manifest's fleet, as one text.
CREATE FUNCTION [dbo].[ConcatManifestFleet] (@ManifestID INT)
RETURNS NVARCHAR(1000)
AS
BEGIN
    DECLARE @FleetNumbers NVARCHAR(1000)
    SET @FleetNumbers = ''
    SELECT @FleetNumbers = @FleetNumbers + CASE WHEN @FleetNumbers = '' THEN '' ELSE ', ' END + ISNULL([Fleet].[FleetNo], '')
    FROM [TMS_ManifestFleet]
    INNER JOIN [Fleet] ON [Fleet].[ID] = [TMS_ManifestFleet].[FleetID]
    WHERE [TMS_ManifestFleet].[ManifestID] = @ManifestID
    ORDER BY [TMS_ManifestFleet].[ID]
    RETURN @FleetNumbers
END
GO
-- dbo.ConcatManifestRego: the registration numbers of a manifest's fleet, as one text.
CREATE FUNCTION [dbo].[ConcatManifestRego] (@ManifestID INT)
RETURNS NVARCHAR(1000)
AS
BEGIN
    DECLARE @Regos NVARCHAR(1000)
    SET @Regos = ''
    SELECT @Regos = @Regos + CASE WHEN @Regos = '' THEN '' ELSE ', ' END + ISNULL([Fleet].[RegistrationNo], '')
    FROM [TMS_ManifestFleet]
    INNER JOIN [Fleet] ON [Fleet].[ID] = [TMS_ManifestFleet].[FleetID]
    WHERE [TMS_ManifestFleet].[ManifestID] = @ManifestID
    ORDER BY [TMS_ManifestFleet].[ID]
    RETURN @Regos
END
GO
-- dbo.ConcatSalesOrderCons: the numbers of the consignments that a sales order's lines are on, each once, as one
-- text (the order's ConsignmentReference).
CREATE FUNCTION [dbo].[ConcatSalesOrderCons] (@SalesOrderID INT)
RETURNS NVARCHAR(1000)
AS
BEGIN
    DECLARE @Consignments NVARCHAR(1000)
    SET @Consignments = ''
    SELECT @Consignments = @Consignments + CASE WHEN @Consignments = '' THEN '' ELSE ', ' END + ISNULL([Cons].[Consignment_Number], '')
    FROM (SELECT DISTINCT [TMS_Consignment].[ID], [TMS_Consignment].[Consignment_Number]
          FROM [SalesOrderLine]
          INNER JOIN [TMS_Consignment] ON [TMS_Consignment].[ID] = [SalesOrderLine].[ConsignmentID]
          WHERE [SalesOrderLine].[SalesOrderID] = @SalesOrderID) AS [Cons]
    ORDER BY [Cons].[ID]
    RETURN @Consignments
END
GO
-- dbo.CanManifestBeCancelled: 1 while nothing on the manifest has moved: no line's item has left (OutActualFlag of the
-- planning row it came from) or arrived (InActualFlag of the row it goes to); else 0.
CREATE FUNCTION [dbo].[CanManifestBeCancelled] (@ManifestID INT)
RETURNS BIT
AS
BEGIN
    IF EXISTS (SELECT 1 FROM [TMS_ManifestLine]
               INNER JOIN [TMS_ConsignmentPlanning] ON [TMS_ConsignmentPlanning].[ID] = [TMS_ManifestLine].[PrevPlanningID]
               WHERE [TMS_ManifestLine].[ManifestID] = @ManifestID AND [TMS_ConsignmentPlanning].[OutActualFlag] = 1)
        RETURN 0
    IF EXISTS (SELECT 1 FROM [TMS_ManifestLine]
               INNER JOIN [TMS_ConsignmentPlanning] ON [TMS_ConsignmentPlanning].[ID] = [TMS_ManifestLine].[NextPlanningID]
               WHERE [TMS_ManifestLine].[ManifestID] = @ManifestID AND [TMS_ConsignmentPlanning].[InActualFlag] = 1)
        RETURN 0
    RETURN 1
END
GO
-- dbo.RemoveTrackingFromManifest: takes every consignment off a manifest, as GetSQL_RemoveTrackingFromManifest does for
-- one line: the planning rows the lines came from are no longer proposed out (a pickup's goes back to the Pickup
-- TRACKING_STATUS, NumField1 1), the lines go, and the manifest's slips need printing again.
CREATE PROCEDURE [dbo].[RemoveTrackingFromManifest] @ManifestID INT
AS
BEGIN
    DECLARE @PickupStatusID INT
    SELECT @PickupStatusID = [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS' AND [NumField1] = 1
    UPDATE [TMS_ConsignmentPlanning]
    SET [OutProposedFlag] = 0
      , [LastMovementDate] = GETDATE()
      , [StatusID] = CASE WHEN @PickupStatusID IS NOT NULL
                               AND EXISTS (SELECT 1 FROM [TMS_ManifestLine]
                                           WHERE [TMS_ManifestLine].[PrevPlanningID] = [TMS_ConsignmentPlanning].[ID]
                                             AND [TMS_ManifestLine].[ManifestID] = @ManifestID AND [TMS_ManifestLine].[ManifestType] = 1)
                          THEN @PickupStatusID ELSE [StatusID] END
    WHERE [ID] IN (SELECT [PrevPlanningID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID)
    DELETE FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID
    UPDATE [TMS_Manifest] SET [BulkSlipPrintNeededFlag] = 1 WHERE [ID] = @ManifestID
END
GO
-- dbo.GetNextManifestLineIDToPickupDeliver: the manifest's next line still to be picked up or delivered (the lowest
-- OrderPosition whose TRACKING_STATUS is none of Delivered 6, Completed 7, Confirmed 8, Not delivered 10, Unable to
-- pick up 12, Picked up 14, Picked up empty 18); 0 when none is left.
CREATE FUNCTION [dbo].[GetNextManifestLineIDToPickupDeliver] (@ManifestID INT)
RETURNS INT
AS
BEGIN
    DECLARE @LineID INT
    SELECT TOP 1 @LineID = [TMS_ManifestLine].[ID]
    FROM [TMS_ManifestLine]
    LEFT JOIN [Param] ON [Param].[ID] = [TMS_ManifestLine].[LineStatusID]
    WHERE [TMS_ManifestLine].[ManifestID] = @ManifestID
      AND ISNULL([Param].[NumField1], 0) NOT IN (6, 7, 8, 10, 12, 14, 18)
    ORDER BY [TMS_ManifestLine].[OrderPosition], [TMS_ManifestLine].[ID]
    RETURN ISNULL(@LineID, 0)
END
GO
-- dbo.GetConsignmentManifestTotalDuration: the minutes of the activities on a manifest's lines (days, hours and
-- minutes of each TMS_ManifestActivity).
CREATE FUNCTION [dbo].[GetConsignmentManifestTotalDuration] (@ManifestID INT)
RETURNS INT
AS
BEGIN
    DECLARE @Minutes INT
    SELECT @Minutes = SUM(CAST([TMS_ManifestActivity].[DurationDay] * 1440 + [TMS_ManifestActivity].[DurationHour] * 60 + [TMS_ManifestActivity].[DurationMinute] AS INT))
    FROM [TMS_ManifestLine]
    INNER JOIN [TMS_ManifestActivity] ON [TMS_ManifestActivity].[ID] = [TMS_ManifestLine].[ManifestActivityID]
    WHERE [TMS_ManifestLine].[ManifestID] = @ManifestID
    RETURN ISNULL(@Minutes, 0)
END
GO
-- dbo.GetAutoCreateManifestTemplate: the manifest templates to make a manifest from today, with the manifest's date:
-- set to auto-create, today inside their start and end dates, the date their days ahead of pickup away, that date's
-- weekday ticked (Pickup_Monday ... Pickup_Sunday; 1 Jan 1900 was a Monday), and none made today already.
CREATE FUNCTION [dbo].[GetAutoCreateManifestTemplate] ()
RETURNS TABLE
AS
RETURN (
    SELECT [Templates].[ID], [Templates].[ManifestDate]
    FROM (SELECT [TMS_ManifestTemplate].[ID], [TMS_ManifestTemplate].[LastAutoCreated]
               , [TMS_ManifestTemplate].[Pickup_Monday], [TMS_ManifestTemplate].[Pickup_Tuesday], [TMS_ManifestTemplate].[Pickup_Wednesday]
               , [TMS_ManifestTemplate].[Pickup_Thursday], [TMS_ManifestTemplate].[Pickup_Friday], [TMS_ManifestTemplate].[Pickup_Saturday], [TMS_ManifestTemplate].[Pickup_Sunday]
               , DATEADD(DAY, [TMS_ManifestTemplate].[AutoCreate_DaysPriorToPickup], CAST(GETDATE() AS DATE)) AS [ManifestDate]
          FROM [TMS_ManifestTemplate]
          WHERE [TMS_ManifestTemplate].[AutoCreate] = 1
            AND ([TMS_ManifestTemplate].[AutoCreate_StartDate] IS NULL OR [TMS_ManifestTemplate].[AutoCreate_StartDate] <= GETDATE())
            AND ([TMS_ManifestTemplate].[AutoCreate_EndDate] IS NULL OR [TMS_ManifestTemplate].[AutoCreate_EndDate] >= CAST(GETDATE() AS DATE))) AS [Templates]
    WHERE ([Templates].[LastAutoCreated] IS NULL OR [Templates].[LastAutoCreated] < CAST(GETDATE() AS DATE))
      AND 1 = CASE DATEDIFF(DAY, '1900-01-01', [Templates].[ManifestDate]) % 7
                  WHEN 0 THEN [Templates].[Pickup_Monday] WHEN 1 THEN [Templates].[Pickup_Tuesday] WHEN 2 THEN [Templates].[Pickup_Wednesday]
                  WHEN 3 THEN [Templates].[Pickup_Thursday] WHEN 4 THEN [Templates].[Pickup_Friday] WHEN 5 THEN [Templates].[Pickup_Saturday]
                  ELSE [Templates].[Pickup_Sunday] END
)
GO
-- dbo.GetCNContainerOrFleetInfo: what carried a consignment, for its invoice: its containers (number, and the length
-- in NumField1 of the CONTAINER_TYPE), else the fleet of the manifests it was on.
CREATE FUNCTION [dbo].[GetCNContainerOrFleetInfo] (@ConsignmentID INT)
RETURNS TABLE
AS
RETURN (
    SELECT 'Container' AS [FleetOrContainer], [TMS_Container].[ContainerNo] AS [FleetOrContainerNo], ISNULL([Param].[NumField1], 0) AS [Length]
    FROM [TMS_ConsignmentContainer]
    INNER JOIN [TMS_Container] ON [TMS_Container].[ID] = [TMS_ConsignmentContainer].[ContainerID]
    LEFT JOIN [Param] ON [Param].[ID] = [TMS_Container].[ContainerTypeID]
    WHERE [TMS_ConsignmentContainer].[ConsignmentID] = @ConsignmentID
    UNION ALL
    SELECT DISTINCT 'Fleet' AS [FleetOrContainer], [Fleet].[FleetNo] AS [FleetOrContainerNo], 0 AS [Length]
    FROM [TMS_ManifestLine]
    INNER JOIN [TMS_Manifest] ON [TMS_Manifest].[ID] = [TMS_ManifestLine].[ManifestID]
    INNER JOIN [Fleet] ON [Fleet].[ID] = [TMS_Manifest].[FleetID]
    WHERE [TMS_ManifestLine].[ConsignmentID] = @ConsignmentID
      AND NOT EXISTS (SELECT 1 FROM [TMS_ConsignmentContainer] WHERE [TMS_ConsignmentContainer].[ConsignmentID] = @ConsignmentID)
)
GO
-- dbo.GetPreDeliveryAsTextV2: a consignment's or order's pre-delivery confirmation attempts (ReferenceTableID of
-- ReferenceTableTypeID) as lines of text, oldest first: when asked, the result, the date confirmed and, with
-- @WithNotes 1, the notes; each line ends with a line break.
CREATE FUNCTION [dbo].[GetPreDeliveryAsTextV2] (@ReferenceTableID INT, @ReferenceTableTypeID INT, @WithNotes INT)
RETURNS NVARCHAR(4000)
AS
BEGIN
    DECLARE @Text NVARCHAR(4000)
    SET @Text = ''
    SELECT @Text = @Text + ISNULL(CONVERT(NVARCHAR(10), [TMS_PreDeliveryConfirmationLine].[DateCreated], 103), '')
                 + ' ' + ISNULL([Param].[Description], '')
                 + CASE WHEN [TMS_PreDeliveryConfirmationLine].[ConfirmedDeliveryDate] IS NULL THEN ''
                        ELSE ' ' + CONVERT(NVARCHAR(10), [TMS_PreDeliveryConfirmationLine].[ConfirmedDeliveryDate], 103) END
                 + CASE WHEN @WithNotes = 1 AND ISNULL([TMS_PreDeliveryConfirmationLine].[Notes], '') <> ''
                        THEN ' ' + [TMS_PreDeliveryConfirmationLine].[Notes] ELSE '' END
                 + CHAR(13) + CHAR(10)
    FROM [TMS_PreDeliveryConfirmationLine]
    LEFT JOIN [Param] ON [Param].[ID] = [TMS_PreDeliveryConfirmationLine].[ConfirmResultID]
    WHERE [TMS_PreDeliveryConfirmationLine].[ReferenceTableID] = @ReferenceTableID
      AND [TMS_PreDeliveryConfirmationLine].[ReferenceTableTypeID] = @ReferenceTableTypeID
    ORDER BY [TMS_PreDeliveryConfirmationLine].[ID]
    RETURN @Text
END
GO
-- dbo.GetNextavailScheduleDate: the first day from @StartDate on which a delivery run goes: its DeliveryRunDay rows
-- hold the days of the delivery cycle it runs on (OffsetDays: days since the cycle's StartDate, modulo its weeks); past
-- the run's cut-off time the day itself is too late. NULL when the run has no days or the cycle is not set up.
-- (@WarehouseID is the warehouse the goods leave from; no table here holds days a warehouse is closed.)
CREATE FUNCTION [dbo].[GetNextavailScheduleDate] (@DeliveryRunID INT, @StartDate DATETIME, @WarehouseID INT)
RETURNS DATETIME
AS
BEGIN
    DECLARE @FirstDay DATETIME
    DECLARE @CycleStart DATETIME
    DECLARE @CycleDays INT
    DECLARE @Next DATETIME
    SELECT TOP 1 @CycleStart = [StartDate], @CycleDays = [NumCycleWeeks] * 7 FROM [TMS_DelivCycleSetup] ORDER BY [ID]
    IF @CycleStart IS NULL OR ISNULL(@CycleDays, 0) = 0
        RETURN NULL
    SET @FirstDay = CAST(CAST(@StartDate AS DATE) AS DATETIME)
    SELECT @FirstDay = DATEADD(DAY, 1, @FirstDay) FROM [DeliveryRun]
    WHERE [ID] = @DeliveryRunID AND [CutOffTime] IS NOT NULL
      AND DATEDIFF(MINUTE, CAST(@StartDate AS DATE), @StartDate) > DATEDIFF(MINUTE, CAST([CutOffTime] AS DATE), [CutOffTime])
    SELECT @Next = MIN(DATEADD(DAY, (([OffsetDays] - DATEDIFF(DAY, @CycleStart, @FirstDay) % @CycleDays) % @CycleDays + @CycleDays) % @CycleDays, @FirstDay))
    FROM [DeliveryRunDay]
    WHERE [DeliveryRunID] = @DeliveryRunID
    RETURN @Next
END
GO
-- dbo.UpdateManifestLineSMSStatus: the MANIFEST_SMS_STATUS of the text message sent for a consignment's line on a
-- manifest. Its caller (clsSendSMS_MessageMedia.PostProcess) passes the SMS log's DocumentID and DocumentID_2, which
-- hold the consignment and the manifest (clsSendSMS.CreateNextJobSMSLog).
CREATE PROCEDURE [dbo].[UpdateManifestLineSMSStatus] @ConsignmentID INT, @ManifestID INT, @StatusID INT
AS
BEGIN
    UPDATE [TMS_ManifestLine] SET [SMSStatusID] = @StatusID
    WHERE [ConsignmentID] = @ConsignmentID AND [ManifestID] = @ManifestID
END
GO
-- dbo.CreateSendRecvFromDebtor: a sender/receiver for a new debtor, with its number and name and linked to it, unless
-- one with that code is there already.
CREATE PROCEDURE [dbo].[CreateSendRecvFromDebtor] @DebtorID INT
AS
BEGIN
    INSERT INTO [SenderReceiver] ([Code], [Name], [DebtorID])
    SELECT ISNULL([Debtor].[DebtorNo], ''), ISNULL([Debtor].[DebtorName], ''), [Debtor].[ID]
    FROM [Debtor]
    WHERE [Debtor].[ID] = @DebtorID
      AND NOT EXISTS (SELECT 1 FROM [SenderReceiver] WHERE [SenderReceiver].[Code] = [Debtor].[DebtorNo])
END
GO
-- dbo.GetManifestConsignmentCost: one row for each consignment on a manifest (its lines) or holding a cost row for it
-- (TMS_ManifestConsignmentCost), for the manifest cost and revenue analysis: the cost row (ID, Cost, Override; 0 when
-- none, and Valid its manifest), Status ADDED (on the manifest, no cost row yet), EXISTS (both) or REMOVED (cost row,
-- no longer on the manifest), the manifest's SubcontractorCost and number, the consignment's revenue before tax
-- (SubTotal and ExtraCharges) and TotalCostWeight (ConsignmentChargeWeight), both 0 once it is off the manifest, so that
-- it takes no share there, its TotalWeight and cost (TMS_ConsignmentCost),
-- and of the items on this manifest: whether they are all of the consignment's (a consignment line, CNItemLineID 0,
-- carries them all) and their share of their consignment lines' CostWeight by items.
CREATE FUNCTION [dbo].[GetManifestConsignmentCost] ()
RETURNS TABLE
AS
RETURN (
    SELECT ISNULL([MCC].[ID], 0) AS [ID], [Pairs].[ManifestID], [Pairs].[ConsignmentID]
         , ISNULL([MCC].[Cost], 0) AS [Cost], ISNULL([MCC].[Override], 0) AS [Override]
         , [TMS_Manifest].[SubcontractorCost], [TMS_Manifest].[ManifestNumber]
         , CASE WHEN [Lines].[ConsignmentID] IS NULL THEN 0 ELSE [TMS_Consignment].[SubTotal] + [TMS_Consignment].[ExtraCharges] END AS [ConsignmentRevenue]
         , CASE WHEN [Lines].[ConsignmentID] IS NULL THEN 0 ELSE [TMS_Consignment].[TotalCostWeight] END AS [ConsignmentChargeWeight]
         , [TMS_Consignment].[TotalWeight] AS [ConsignmentWeight]
         , ISNULL([TMS_ConsignmentCost].[TotalCost], 0) AS [ConsignmentTotalCosts]
         , ISNULL([MCC].[ManifestID], 0) AS [Valid]
         , CASE WHEN [MCC].[ID] IS NULL THEN 'ADDED' WHEN [Lines].[ConsignmentID] IS NULL THEN 'REMOVED' ELSE 'EXISTS' END AS [Status]
         , CASE WHEN [Lines].[WholeConsignment] = 1
                  OR [Lines].[ItemCount] >= (SELECT COUNT(*) FROM [TMS_CNItemLine]
                                             INNER JOIN [TMS_ConsignmentLine] ON [TMS_ConsignmentLine].[ID] = [TMS_CNItemLine].[ConsignmentLineID]
                                             WHERE [TMS_ConsignmentLine].[ConsignmentID] = [Pairs].[ConsignmentID])
                THEN 1 ELSE 0 END AS [AllItemsManifested]
         , ISNULL([Lines].[ItemsChargeWeight], 0) AS [ItemsChargeWeight]
    FROM (SELECT [ManifestID], [ConsignmentID] FROM [TMS_ManifestLine]
          UNION
          SELECT [ManifestID], [ConsignmentID] FROM [TMS_ManifestConsignmentCost]) AS [Pairs]
    INNER JOIN [TMS_Manifest] ON [TMS_Manifest].[ID] = [Pairs].[ManifestID]
    INNER JOIN [TMS_Consignment] ON [TMS_Consignment].[ID] = [Pairs].[ConsignmentID]
    LEFT JOIN [TMS_ConsignmentCost] ON [TMS_ConsignmentCost].[ConsignmentID] = [Pairs].[ConsignmentID]
    LEFT JOIN [TMS_ManifestConsignmentCost] AS [MCC] ON [MCC].[ManifestID] = [Pairs].[ManifestID] AND [MCC].[ConsignmentID] = [Pairs].[ConsignmentID]
    LEFT JOIN (SELECT [Items].[ManifestID], [Items].[ConsignmentID]
                    , MAX(CASE WHEN [Items].[CNItemLineID] = 0 THEN 1 ELSE 0 END) AS [WholeConsignment]
                    , SUM(CASE WHEN [Items].[CNItemLineID] > 0 THEN 1 ELSE 0 END) AS [ItemCount]
                    , SUM(CASE WHEN [TMS_ConsignmentLine].[Items] > 0 THEN [TMS_ConsignmentLine].[CostWeight] * [TMS_CNItemLine].[Items] / [TMS_ConsignmentLine].[Items] ELSE 0 END) AS [ItemsChargeWeight]
               FROM (SELECT DISTINCT [ManifestID], [ConsignmentID], [CNItemLineID] FROM [TMS_ManifestLine]) AS [Items]
               LEFT JOIN [TMS_CNItemLine] ON [TMS_CNItemLine].[ID] = [Items].[CNItemLineID]
               LEFT JOIN [TMS_ConsignmentLine] ON [TMS_ConsignmentLine].[ID] = [TMS_CNItemLine].[ConsignmentLineID]
               GROUP BY [Items].[ManifestID], [Items].[ConsignmentID]) AS [Lines]
           ON [Lines].[ManifestID] = [Pairs].[ManifestID] AND [Lines].[ConsignmentID] = [Pairs].[ConsignmentID]
)
GO
-- dbo.GetManifestConsignmentCostUpdatedSince: the rows of dbo.GetManifestConsignmentCost for the manifests a change since
-- @StartDate touches: a manifest or consignment updated since then (LastUpdated), and every manifest that carries one of
-- those manifests' consignments, so that each consignment's legs and each manifest's consignments come back whole.
CREATE FUNCTION [dbo].[GetManifestConsignmentCostUpdatedSince] (@StartDate DATETIME)
RETURNS TABLE
AS
RETURN (
    SELECT [All].*
    FROM [dbo].[GetManifestConsignmentCost]() AS [All]
    WHERE [All].[ManifestID] IN (SELECT [Related].[ManifestID]
                                 FROM [dbo].[GetManifestConsignmentCost]() AS [Related]
                                 WHERE [Related].[ConsignmentID] IN (SELECT [Changed].[ConsignmentID]
                                                                     FROM [dbo].[GetManifestConsignmentCost]() AS [Changed]
                                                                     INNER JOIN [TMS_Manifest] ON [TMS_Manifest].[ID] = [Changed].[ManifestID]
                                                                     INNER JOIN [TMS_Consignment] ON [TMS_Consignment].[ID] = [Changed].[ConsignmentID]
                                                                     WHERE [TMS_Manifest].[LastUpdated] >= @StartDate OR [TMS_Consignment].[LastUpdated] >= @StartDate))
)
GO
-- Consignment credits (clsCNCredit) and their lines.
CREATE TABLE [TMS_CNCredit] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignCreditNo] NVARCHAR(255) NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [CreditDate] DATETIME NULL,
    [CustomerReference] NVARCHAR(255) NULL,
    [CreditScopeID] INT NOT NULL DEFAULT 0,
    [CreditInvoiceID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [CreditReasonID] INT NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [EnteredByUserID] INT NOT NULL DEFAULT 0,
    [WhenCreated] DATETIME NULL,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL,
    [CustomerManAddress] INT NOT NULL DEFAULT 0,
    [CustomerAddress] NVARCHAR(255) NULL,
    [CustomerContactName] NVARCHAR(255) NULL,
    [CustomerName] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_CNCreditLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CNCreditID] INT NOT NULL DEFAULT 0,
    [DebitLine] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [DepotID] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] FLOAT NOT NULL DEFAULT 0,
    [ChargeRate] FLOAT NOT NULL DEFAULT 0,
    [LineTotal] FLOAT NOT NULL DEFAULT 0,
    [Tax] FLOAT NOT NULL DEFAULT 0
)
GO
-- Pickup requests (clsCNPickupRequest): a consignment's fields, kept until the pickup becomes a consignment.
CREATE TABLE [TMS_CNPickupRequest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Consignment_Number] NVARCHAR(255) NULL,
    [Consignment_Reference] NVARCHAR(255) NULL,
    [Consignment_Date] DATETIME NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NULL,
    [SenderID] INT NOT NULL DEFAULT 0,
    [SenderAddressID] INT NOT NULL DEFAULT 0,
    [SenderManAddress] INT NOT NULL DEFAULT 0,
    [SenderName] NVARCHAR(255) NULL,
    [SenderContactName] NVARCHAR(255) NULL,
    [SenderTelephoneNo] NVARCHAR(255) NULL,
    [SenderAreaID] INT NOT NULL DEFAULT 0,
    [PickupFlag] INT NOT NULL DEFAULT 0,
    [PickupDate] DATETIME NULL,
    [PickupTimeFrom] DATETIME NULL,
    [PickupTimeTo] DATETIME NULL,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverManAddress] INT NOT NULL DEFAULT 0,
    [ReceiverName] NVARCHAR(255) NULL,
    [ReceiverContactName] NVARCHAR(255) NULL,
    [ReceiverAreaID] INT NOT NULL DEFAULT 0,
    [ReceiverTelephoneNo] NVARCHAR(255) NULL,
    [DeliveryFlag] INT NOT NULL DEFAULT 0,
    [DeliveryDate] DATETIME NULL,
    [DeliveryTimeFrom] DATETIME NULL,
    [DeliveryTimeTo] DATETIME NULL,
    [ActualDeliveryDate] DATETIME NULL,
    [ActualDeliveryTime] DATETIME NULL,
    [PhysicalStatusID] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(MAX) NULL,
    [FreightTypeID] INT NOT NULL DEFAULT 0,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [PODRequiredFlag] INT NOT NULL DEFAULT 0,
    [TransportModeID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Note] NVARCHAR(255) NULL,
    [InsurerOfGoods] NVARCHAR(255) NULL,
    [InsuredValue] FLOAT NOT NULL DEFAULT 0,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGSubClassID] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber] NVARCHAR(255) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [DGPackGroupID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [OverrideSubTotal] INT NOT NULL DEFAULT 0,
    [OrgSubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [AutoPickup] INT NOT NULL DEFAULT 0,
    [AutoDelivery] INT NOT NULL DEFAULT 0,
    [CubicWeight] FLOAT NOT NULL DEFAULT 0,
    [ChargeWeight] FLOAT NOT NULL DEFAULT 0,
    [CubicOnForwardWeight] FLOAT NOT NULL DEFAULT 0,
    [ChargeOnForwardWeight] FLOAT NOT NULL DEFAULT 0,
    [CustomerManAddress] INT NOT NULL DEFAULT 0,
    [CustomerName] NVARCHAR(255) NULL,
    [CustomerAddress] NVARCHAR(255) NULL,
    [CustomerContactName] NVARCHAR(255) NULL,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [Forwarding_PreforwarderID] INT NOT NULL DEFAULT 0,
    [Forwarding_OnforwarderID] INT NOT NULL DEFAULT 0,
    [Forwarding_PreforwardingReference] NVARCHAR(255) NULL,
    [Forwarding_OnforwardingReference] NVARCHAR(255) NULL,
    [ConsignImported] INT NOT NULL DEFAULT 0,
    [WebUserID] INT NOT NULL DEFAULT 0,
    [SealNo] NVARCHAR(255) NULL,
    [PrintDate] DATETIME NULL,
    [PrintCount] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [IsDamaged] INT NOT NULL DEFAULT 0,
    [IsShort] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_CNPickupRequestLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NULL,
    [Reference] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [CommodityID] INT NOT NULL DEFAULT 0,
    [Items] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Pallets] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PalletTypeID] INT NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Length] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Cubic] FLOAT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargingMethodID] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeFixedAmt] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MinChargeAmt] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [LineTax] FLOAT NOT NULL DEFAULT 0,
    [LineTotal] FLOAT NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(MAX) NULL,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGSubClassID] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber] NVARCHAR(255) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [DGPackGroupID] INT NOT NULL DEFAULT 0,
    [DGPackTypeDesc] NVARCHAR(255) NULL,
    [DGNumberOfPacks] INT NOT NULL DEFAULT 0,
    [DGQty] FLOAT NOT NULL DEFAULT 0,
    [DG_UOMID] INT NOT NULL DEFAULT 0,
    [FreightTypeID] INT NOT NULL DEFAULT 0,
    [DGFreightFlag] INT NOT NULL DEFAULT 0,
    [DGWeightValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DGWeightType] NVARCHAR(255) NULL,
    [CommodityDetailDesc] NVARCHAR(MAX) NULL
)
GO
-- Pre-deliveries and pre-delivery confirmations: bookings made with receivers before delivery.
CREATE TABLE [TMS_CNPreDelivery] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [BookedWith] NVARCHAR(255) NULL,
    [ConfirmationResultID] INT NOT NULL DEFAULT 0,
    [BookinDate] DATETIME NULL,
    [SenderReceiverID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_CNPreDeliveryLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [CNPreDeliveryID] INT NOT NULL DEFAULT 0,
    [ConfirmedDeliveryDate] DATETIME NULL,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [TMS_PreDeliveryConfirmation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ManifestStartDate] DATETIME NULL,
    [ManifestFinishDate] DATETIME NULL,
    [ConsignmentDeliveryDate] DATETIME NULL,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [BookedWith] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_PreDeliveryConfirmationLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DateCreated] DATETIME NULL,
    [ConfirmResultID] INT NOT NULL DEFAULT 0,
    [ConfirmedDeliveryDate] DATETIME NULL,
    [PreDeliveryConfirmationID] INT NOT NULL DEFAULT 0,
    [ReferenceTableID] INT NOT NULL DEFAULT 0,
    [ReferenceTableTypeID] INT NOT NULL DEFAULT 0,
    [AttemptNumber] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0
)
GO
-- Web batches of consignments and the fields the web entry screen shows.
CREATE TABLE [TMS_CNWebBatch] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Sequence] INT NOT NULL DEFAULT 0,
    [WebBatchNumber] NVARCHAR(255) NULL,
    [DateCreated] DATETIME NULL,
    [CreatedByWebUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_CNWebBatchLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TMS_CNWebBatchID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WebConsignmentField] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WebUserID] INT NOT NULL DEFAULT 0,
    [ConsignmentFieldID] INT NOT NULL DEFAULT 0
)
GO
-- Barcode scan files and their lines, consignment item barcodes, and the scan log.
CREATE TABLE [TMS_CNBarcodeScanFile] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LocationRefTypeID] INT NOT NULL DEFAULT 0,
    [LocationRefID] INT NOT NULL DEFAULT 0,
    [Filename] NVARCHAR(255) NULL,
    [DateCreated] DATETIME NULL
)
GO
CREATE TABLE [TMS_CNBarcodeScanFileLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CNBarcodeScanFileID] INT NOT NULL DEFAULT 0,
    [TrackingID] INT NOT NULL DEFAULT 0,
    [CNItemDetailID] INT NOT NULL DEFAULT 0,
    [Barcode] NVARCHAR(255) NULL,
    [Scanned] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ConsignmentScanFile] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [Filename] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_CNItemDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ConsignmentLineID] INT NOT NULL DEFAULT 0,
    [ItemNo] INT NOT NULL DEFAULT 0,
    [ItemType] INT NOT NULL DEFAULT 0,
    [BarCode] NVARCHAR(255) NULL,
    [Scanned] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [BarcodeScanLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Barcode] NVARCHAR(255) NULL,
    [ScanDate] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [DepotID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ScanActionID] INT NOT NULL DEFAULT 0,
    [ManifestQueueID] INT NOT NULL DEFAULT 0,
    [DepotDockLocationID] INT NOT NULL DEFAULT 0,
    [ScanQuantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CNItemLineID] INT NOT NULL DEFAULT 0
)
GO
-- Extra charges (fuel levy, transport-mode charges, ...) and their translations.
CREATE TABLE [ExtraCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [NonEditable] INT NOT NULL DEFAULT 0,
    [ApplyFuelLevy] INT NOT NULL DEFAULT 0,
    [ApplyToMinimum] INT NOT NULL DEFAULT 0,
    [PricingCodePID] INT NOT NULL DEFAULT 0,
    [UseCostCentreFlag] INT NOT NULL DEFAULT 0,
    [ManualServiceFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ExtraCharge_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ExtraChargeID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
-- A consignment's reattempts, number register, import exceptions, BCTI remittances, change log, cost uploads,
-- pallets, photos, invoice documents, proofs of delivery and pickup.
CREATE TABLE [TMS_CNReattempts] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ReattemptOption] INT NOT NULL DEFAULT 0,
    [ReattemptDate] NVARCHAR(255) NULL,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [ChargeAmount] FLOAT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_CNRegister] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentNumber] NVARCHAR(255) NULL,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_CNImportExceptions] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [RawDataLine] NVARCHAR(255) NULL,
    [ErrorMessage] NVARCHAR(255) NULL,
    [FileName] NVARCHAR(255) NULL,
    [LogWhen] DATETIME NULL,
    [ConsignmentImportExceptionTypeID] INT NOT NULL DEFAULT 0,
    [IsExceptionCleared] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentBCTI] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Reconciled] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [BCTI_Reference] NVARCHAR(255) NULL,
    [BCTI_ProposedAmt] FLOAT NOT NULL DEFAULT 0,
    [BCTI_PaymentAmt] FLOAT NOT NULL DEFAULT 0,
    [BCTI_InvoiceNo] NVARCHAR(255) NULL,
    [BCTI_InvoiceDate] DATETIME NULL,
    [BCTI_FileDate] DATETIME NULL,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ConsignCreditID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentChangeLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [DateSent] DATETIME NULL,
    [NotSent] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ConsignmentStatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentCostUpload] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SubcontractorCode] NVARCHAR(255) NULL,
    [InvoiceNo] NVARCHAR(255) NULL,
    [Charges] FLOAT NOT NULL DEFAULT 0,
    [UploadDateTime] DATETIME NULL,
    [ConsignmentNo] NVARCHAR(255) NULL,
    [Reversed] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentPallet] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [PalletCompanyID] INT NOT NULL DEFAULT 0,
    [QtyIn] FLOAT NOT NULL DEFAULT 0,
    [QtyOut] FLOAT NOT NULL DEFAULT 0,
    [PalletTransferNo] NVARCHAR(255) NULL,
    [QtyExchange] FLOAT NOT NULL DEFAULT 0,
    [IsManuallyCompleted] INT NOT NULL DEFAULT 0,
    [PODID] INT NOT NULL DEFAULT 0,
    [IsOnPOD] INT NOT NULL DEFAULT 0
)
GO
-- The devices' pallet counts waiting to be filed (clsTMS_ConsignmentPallet.ProcessPDAConsignmentPalletQueue copies a row
-- in with INSERT ... SELECT and no column list, so TMS_ConsignmentPallet's columns after ID follow the nine it selects).
CREATE TABLE [PDA_ConsignmentPalletQueue] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PDAUID] NVARCHAR(255) NULL,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [PalletCompanyID] INT NOT NULL DEFAULT 0,
    [QtyIn] FLOAT NOT NULL DEFAULT 0,
    [QtyOut] FLOAT NOT NULL DEFAULT 0,
    [PalletTransferNo] NVARCHAR(255) NULL,
    [QtyExchange] FLOAT NOT NULL DEFAULT 0,
    [IsManuallyCompleted] INT NOT NULL DEFAULT 0,
    [PODID] INT NOT NULL DEFAULT 0,
    [IsOnPOD] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
-- A consignment's photos, filed from the devices' queue (clsConsignmentPhotos.ProcessPDAConsignmentPhotoQueue copies a
-- queue row in with INSERT ... SELECT and no column list, so the columns after ID keep the queue's order), and that queue.
CREATE TABLE [TMS_ConsignmentPhotos] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PDAUID] NVARCHAR(255) NULL,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [EventTypeID] INT NOT NULL DEFAULT 0,
    [FileName] NVARCHAR(255) NULL,
    [Latitude] FLOAT NOT NULL DEFAULT 0,
    [Longitude] FLOAT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PDA_ConsignmentPhotoQueue] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PDAUID] NVARCHAR(255) NULL,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [EventTypeID] INT NOT NULL DEFAULT 0,
    [FileName] NVARCHAR(255) NULL,
    [Latitude] FLOAT NOT NULL DEFAULT 0,
    [Longitude] FLOAT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [FileContent] VARBINARY(MAX) NULL
)
GO
CREATE TABLE [ConsignmentInvoiceDocument] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Reference] NVARCHAR(255) NULL,
    [Filename] NVARCHAR(255) NULL,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [FolderName] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_GPSConsignment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GPSConsignmentID] NVARCHAR(255) NULL,
    [GPSUnitID] NVARCHAR(255) NULL,
    [GPSJobFound] INT NOT NULL DEFAULT 0,
    [GPSStatus] NVARCHAR(255) NULL,
    [GPSText] NVARCHAR(255) NULL,
    [GPSDateTime] DATETIME NULL,
    [ICSJobFound] INT NOT NULL DEFAULT 0,
    [ICSTrackingID] INT NOT NULL DEFAULT 0,
    [ICSConsignmentID] INT NOT NULL DEFAULT 0,
    [ICSManifestID] INT NOT NULL DEFAULT 0,
    [ICSChangedDate] DATETIME NULL,
    [ICSGPSRequest] NVARCHAR(255) NULL,
    [ICSGPSRequestDate] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [GPSFleetID] INT NOT NULL DEFAULT 0,
    [ICSFleetID] INT NOT NULL DEFAULT 0,
    [ICSUnitID] NVARCHAR(255) NULL,
    [ICSOrderPosition] INT NOT NULL DEFAULT 0,
    [GPSOrderPosition] INT NOT NULL DEFAULT 0,
    [Processed] INT NOT NULL DEFAULT 0,
    [ICSGPSSystemID] INT NOT NULL DEFAULT 0,
    [GPSVehicle] NVARCHAR(255) NULL,
    [GPSDriver] NVARCHAR(255) NULL,
    [GPSStartTime] DATETIME NULL,
    [GPSPickUpTime] DATETIME NULL,
    [GPSCompleteTime] DATETIME NULL
)
GO
CREATE TABLE [TMS_POD] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DriverID] INT NOT NULL DEFAULT 0,
    [DateSigned] DATETIME NULL,
    [ReceivedBy] NVARCHAR(255) NULL,
    [ConditionID] INT NOT NULL DEFAULT 0,
    [ConditionNote] NVARCHAR(255) NULL,
    [Latitude] FLOAT NOT NULL DEFAULT 0,
    [Longitude] FLOAT NOT NULL DEFAULT 0,
    [DateArrived] DATETIME NULL,
    [SignatureImage] VARBINARY(MAX) NULL,
    [ManifestID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_POP] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [Signature] VARBINARY(MAX) NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [ReasonNote] NVARCHAR(255) NULL,
    [Lat] FLOAT NOT NULL DEFAULT 0,
    [Long] FLOAT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [DateTime] DATETIME NULL,
    [DateArrived] DATETIME NULL,
    [ProcessedDatetime] DATETIME NULL
)
GO
CREATE TABLE [TMS_POP_CNItemLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POPID] INT NOT NULL DEFAULT 0,
    [ProcessedDateTime] DATETIME NULL,
    [CNItemLineID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [ReasonNote] NVARCHAR(255) NULL,
    [ManifestLineID] INT NOT NULL DEFAULT 0
)
GO
-- Who pays, and which depot serves: commodity debtors, default debtors, sender/receiver depots, area-to-area customers,
-- dangerous goods pairs that may not travel together, and the delivery cycle.
CREATE TABLE [TMS_CommodityDebtor] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CommodityID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [AllowUse] INT NOT NULL DEFAULT 0,
    [BlockUse] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_DefaultDebtor] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SenderID] INT NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReciprocalFlag] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SenderReceiverDepot] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [DepotID] INT NOT NULL DEFAULT 0,
    [AreaID] INT NOT NULL DEFAULT 0,
    [Distance] FLOAT NOT NULL DEFAULT 0,
    [IsDefault] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [AreaToAreaCustomer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [AreaToAreaID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_DGMatrix] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DGClassID1] INT NOT NULL DEFAULT 0,
    [DGClassID2] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber1] NVARCHAR(255) NULL,
    [DGUNIDNumber2] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_DelivCycleSetup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StartDate] DATETIME NULL,
    [NumCycleWeeks] INT NOT NULL DEFAULT 0,
    [Monday_Valid] INT NOT NULL DEFAULT 0,
    [Tuesday_Valid] INT NOT NULL DEFAULT 0,
    [Wednesday_Valid] INT NOT NULL DEFAULT 0,
    [Thursday_Valid] INT NOT NULL DEFAULT 0,
    [Friday_valid] INT NOT NULL DEFAULT 0,
    [Saturday_valid] INT NOT NULL DEFAULT 0,
    [Sunday_valid] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
-- Consignment templates: a consignment's columns with the days and dates it is made on.
CREATE TABLE [TMS_ConsignmentTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Consignment_Number] NVARCHAR(255) NULL,
    [Consignment_Reference] NVARCHAR(255) NULL,
    [Consignment_Date] DATETIME NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [SenderID] INT NOT NULL DEFAULT 0,
    [SenderManAddress] INT NOT NULL DEFAULT 0,
    [SenderAddressID] INT NOT NULL DEFAULT 0,
    [SenderName] NVARCHAR(255) NULL,
    [SenderContactName] NVARCHAR(255) NULL,
    [SenderTelephoneNo] NVARCHAR(255) NULL,
    [SenderAreaID] INT NOT NULL DEFAULT 0,
    [PickupFlag] INT NOT NULL DEFAULT 0,
    [PickupDate] DATETIME NULL,
    [PickupTimeFrom] DATETIME NULL,
    [PickupTimeTo] DATETIME NULL,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReceiverManAddress] INT NOT NULL DEFAULT 0,
    [ReceiverAddressID] INT NOT NULL DEFAULT 0,
    [ReceiverName] NVARCHAR(255) NULL,
    [ReceiverContactName] NVARCHAR(255) NULL,
    [ReceiverTelephoneNo] NVARCHAR(255) NULL,
    [ReceiverAreaID] INT NOT NULL DEFAULT 0,
    [DeliveryFlag] INT NOT NULL DEFAULT 0,
    [DeliveryDate] DATETIME NULL,
    [DeliveryTimeFrom] DATETIME NULL,
    [DeliveryTimeTo] DATETIME NULL,
    [ActualDeliveryDate] DATETIME NULL,
    [ActualDeliveryTime] DATETIME NULL,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [PhysicalStatusID] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(255) NOT NULL DEFAULT '',
    [FreightTypeID] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [PODRequiredFlag] INT NOT NULL DEFAULT 0,
    [TransportModeID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGSubClassID] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber] NVARCHAR(255) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [DGPAckGroupID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OrgSubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OverrideSubTotal] INT NOT NULL DEFAULT 0,
    [ExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Note] NVARCHAR(255) NULL,
    [Forwarding_PreforwarderID] INT NOT NULL DEFAULT 0,
    [Forwarding_OnforwarderID] INT NOT NULL DEFAULT 0,
    [Forwarding_PreforwardingReference] NVARCHAR(255) NULL,
    [Forwarding_OnforwardingReference] NVARCHAR(255) NULL,
    [InsurerOfGoods] NVARCHAR(255) NULL,
    [InsuredValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [AutoPickup] INT NOT NULL DEFAULT 0,
    [AutoDelivery] INT NOT NULL DEFAULT 0,
    [CubicWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CubicOnForwardWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeOnForwardWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CustomerManAddress] INT NOT NULL DEFAULT 0,
    [CustomerAddress] NVARCHAR(255) NULL,
    [CustomerContactName] NVARCHAR(255) NULL,
    [CustomerName] NVARCHAR(255) NULL,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [CNQuoteID] INT NOT NULL DEFAULT 0,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [ConsignImported] INT NOT NULL DEFAULT 0,
    [WebUserID] INT NOT NULL DEFAULT 0,
    [Pickup_Monday] INT NOT NULL DEFAULT 0,
    [Pickup_Tuesday] INT NOT NULL DEFAULT 0,
    [Pickup_Wednesday] INT NOT NULL DEFAULT 0,
    [Pickup_Thursday] INT NOT NULL DEFAULT 0,
    [Pickup_Friday] INT NOT NULL DEFAULT 0,
    [Pickup_Saturday] INT NOT NULL DEFAULT 0,
    [Pickup_Sunday] INT NOT NULL DEFAULT 0,
    [AutoCreate] INT NOT NULL DEFAULT 0,
    [AutoCreate_StartDate] DATETIME NULL,
    [AutoCreate_EndDate] DATETIME NULL,
    [AutoCreate_DaysPriorToPickup] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [PickupDepotID] INT NOT NULL DEFAULT 0,
    [DeliveryDepotID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentTemplateLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NULL,
    [Reference] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [CommodityID] INT NOT NULL DEFAULT 0,
    [Items] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Pallets] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PalletTypeID] INT NOT NULL DEFAULT 0,
    [PalletSpaces] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Length] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Cubic] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargingMethodID] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeFixedAmt] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [MinChargeAmt] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [LineTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NULL,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGSubClassID] INT NOT NULL DEFAULT 0,
    [DGUNIDNumber] NVARCHAR(255) NULL,
    [DGShippingDesc] NVARCHAR(255) NULL,
    [DGPackGroupID] INT NOT NULL DEFAULT 0,
    [DGPackTypeDesc] NVARCHAR(255) NULL,
    [DGNumberOfPacks] INT NOT NULL DEFAULT 0,
    [DGQty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DG_UOMID] INT NOT NULL DEFAULT 0,
    [FreightTypeID] INT NOT NULL DEFAULT 0,
    [DGFreightFlag] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [CubicWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CommodityDetailDesc] NVARCHAR(MAX) NULL,
    [CalcDescription] NVARCHAR(MAX) NULL,
    [PricedOK] INT NOT NULL DEFAULT 0,
    [ConsignmentChildID] INT NOT NULL DEFAULT 0,
    [StartAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EndAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Density] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ProdAltUOMID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [ManualPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UseManualPrice] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ConsignmentTemplateExtraCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Priority] INT NULL,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FixedAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NULL,
    [Override] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [AutoPopulated] INT NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] INT NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] INT NOT NULL DEFAULT 0,
    [ConsignmentContainerID] INT NOT NULL DEFAULT 0
)
GO
-- Containers and where each one is.
CREATE TABLE [TMS_Container] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ContainerTypeID] INT NOT NULL DEFAULT 0,
    [ContainerNo] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ContainerTracking] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DepotID] INT NOT NULL DEFAULT 0,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ContainerID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ArrivedDate] DATETIME NULL
)
GO
-- Manifest activities, consignment costs per manifest, reasons lines were not delivered, the extra costs a
-- manifest carries, and the queue of device requests on manifests.
CREATE TABLE [TMS_ManifestActivity] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TypeID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [DurationDay] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DurationHour] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DurationMinute] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestConsignmentCost] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [Cost] FLOAT NOT NULL DEFAULT 0,
    [Override] INT NOT NULL DEFAULT 0,
    [ManifestRevenue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_ManifestLineNotDeliveredReason] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestLineID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [ReasonNote] NVARCHAR(255) NULL,
    [CreatedDateTime] DATETIME NULL,
    [CreatedUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ExtraCost] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [NonEditable] INT NOT NULL DEFAULT 0,
    [DefaultUOMID] INT NOT NULL DEFAULT 0,
    [PricingCodeID] INT NOT NULL DEFAULT 0,
    [ApplyFuelLevy] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ExtraCost_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TMS_ExtraCostID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [PDA_ManifestQueue] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [UpdateType] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [WhenQueued] DATETIME NULL,
    [Processed] INT NOT NULL DEFAULT 0
)
GO
-- Manifest templates (clsTMS_ManifestTemplate): a manifest's columns with the days it runs on, its fleet and runs.
CREATE TABLE [TMS_ManifestTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [LastAutoCreated] DATETIME NULL,
    [ManifestNumber] NVARCHAR(255) NULL,
    [DateEntered] DATETIME NULL,
    [FromDepotID] INT NOT NULL DEFAULT 0,
    [ToDepotID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [EstStartDateTime] DATETIME NULL,
    [EstFinishDateTime] DATETIME NULL,
    [ActStartDateTime] DATETIME NULL,
    [ActFinishDateTime] DATETIME NULL,
    [StartOdometer] INT NOT NULL DEFAULT 0,
    [FinishOdometer] INT NOT NULL DEFAULT 0,
    [RouteCodeID] INT NOT NULL DEFAULT 0,
    [VehicleTypeID] INT NOT NULL DEFAULT 0,
    [LoadTypeID] INT NOT NULL DEFAULT 0,
    [LoadedBy] NVARCHAR(255) NULL,
    [SealNumber] NVARCHAR(255) NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [TruckID] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [SubcontractorRegNo] NVARCHAR(255) NULL,
    [SubcontractorInvoiceRef] NVARCHAR(255) NULL,
    [SubcontractorCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CarrierID] INT NOT NULL DEFAULT 0,
    [Vessel] NVARCHAR(255) NULL,
    [CarrierInvoiceRef] NVARCHAR(255) NULL,
    [CarrierCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Note] NVARCHAR(255) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [ManifestKilometres] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ManifestHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [FromLocationType] INT NOT NULL DEFAULT 0,
    [ToLocationType] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [OverrideCarrierCost] INT NOT NULL DEFAULT 0,
    [OverrideSubCost] INT NOT NULL DEFAULT 0,
    [TotalCosts] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CarrierInvoiceID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Pickup_Monday] INT NOT NULL DEFAULT 0,
    [Pickup_Tuesday] INT NOT NULL DEFAULT 0,
    [Pickup_Wednesday] INT NOT NULL DEFAULT 0,
    [Pickup_Thursday] INT NOT NULL DEFAULT 0,
    [Pickup_Friday] INT NOT NULL DEFAULT 0,
    [Pickup_Saturday] INT NOT NULL DEFAULT 0,
    [Pickup_Sunday] INT NOT NULL DEFAULT 0,
    [AutoCreate] INT NOT NULL DEFAULT 0,
    [AutoCreate_StartDate] DATETIME NULL,
    [AutoCreate_EndDate] DATETIME NULL,
    [AutoCreate_DaysPriorToPickup] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_ManifestFleetTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Cubic] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Items] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Pallets] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PalletSpaces] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Consignments] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_ManifestDeliveryRunTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0
)
GO
-- Delivery runs: a depot's runs, the postcodes and suburbs each serves, and the days it leaves.
CREATE TABLE [DeliveryRun] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [DepotID] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [DoNotScheduleFlag] INT NOT NULL DEFAULT 0,
    [AutoManifestTimeFrom] DATETIME NULL,
    [AutoManifestTimeTo] DATETIME NULL,
    [CutOffTime] DATETIME NULL,
    [NextDayCutOffFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DeliveryRun_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL
)
GO
CREATE TABLE [DeliveryRunPostCode] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [PostCode] NVARCHAR(255) NULL,
    [Suburb] NVARCHAR(255) NULL
)
GO
CREATE TABLE [DeliveryRunDay] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [OffsetDays] INT NOT NULL DEFAULT 0,
    [StartTime] DATETIME NULL
)
GO
-- Driver payments: one-off payments, and payment sheets with their detail lines.
CREATE TABLE [TMS_DriverPayment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PaymentNo] NVARCHAR(255) NULL,
    [PaymentDate] DATETIME NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [RunsheetID] INT NOT NULL DEFAULT 0,
    [OperatingDepotID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [Amount] FLOAT NOT NULL DEFAULT 0,
    [Remarks] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_DriverPaymtHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StatusID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [PaymentNo] NVARCHAR(255) NULL,
    [PaymentDate] DATETIME NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [HourlyRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [TotalDeliveryHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalPickupHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalDeliveryCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalPickupCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [Printed] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_DriverPaymtDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WorkingDate] DATETIME NULL,
    [HourlyRate] FLOAT NOT NULL DEFAULT 0,
    [WorkingHours] FLOAT NOT NULL DEFAULT 0,
    [LineNotes] NVARCHAR(255) NULL,
    [LineTotalCost] NVARCHAR(255) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [Override] INT NOT NULL DEFAULT 0,
    [DriverPaymtHeaderID] INT NOT NULL DEFAULT 0
)
GO
-- Subcontractors, their payments, invoice uploads and zones (postcodes they serve).
CREATE TABLE [TMS_Subcontractor] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LabelPrinterName] NVARCHAR(255) NULL,
    [DoNotAutoPrintLabels] INT NOT NULL DEFAULT 0,
    [ConsignmentLabelFormatID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [AdminFeePercentage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [Licence] NVARCHAR(255) NULL,
    [ExpiryDate] DATETIME NULL,
    [VehicleMake] NVARCHAR(255) NULL,
    [VehicleModel] NVARCHAR(255) NULL,
    [VehicleYear] NVARCHAR(255) NULL,
    [VehicleRegistration] NVARCHAR(255) NULL,
    [VehicleRadioSerialNo] NVARCHAR(255) NULL,
    [VehicleCom] NVARCHAR(255) NULL,
    [Incorporated] INT NOT NULL DEFAULT 0,
    [CostCalculationMethodPID] INT NOT NULL DEFAULT 0,
    [WebAddress] NVARCHAR(255) NULL,
    [RequiresFreightDimensions] INT NOT NULL DEFAULT 0,
    [ConnotePrefix] NVARCHAR(255) NULL,
    [ConnoteNumberLength] INT NOT NULL DEFAULT 0,
    [ConnoteNumberStartAt] INT NOT NULL DEFAULT 0,
    [RequiresPackageWeight] INT NOT NULL DEFAULT 0,
    [ServiceCodeID] INT NOT NULL DEFAULT 0,
    [PostagePaid] INT NOT NULL DEFAULT 0,
    [ImportConsignmentCost] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SubcontractorPaymentHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StatusID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [PaymentNo] NVARCHAR(255) NULL,
    [PaymentDate] DATETIME NULL,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [HourlyRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [TotalDeliveryHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalPickupHours] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalDeliveryCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalPickupCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [Printed] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SubcontractorPaymentDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WorkingDate] DATETIME NULL,
    [HourlyRate] FLOAT NOT NULL DEFAULT 0,
    [WorkingHours] FLOAT NOT NULL DEFAULT 0,
    [LineNotes] NVARCHAR(255) NULL,
    [LineTotalCost] NVARCHAR(255) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [Override] INT NOT NULL DEFAULT 0,
    [SubcontractorPaymentHeaderID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_SubcontractorInvoiceUpload] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SubcontractorCode] NVARCHAR(255) NULL,
    [ConsignmentNo] NVARCHAR(255) NULL,
    [InvoiceNo] NVARCHAR(255) NULL,
    [Charges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UploadDateTime] DATETIME NULL,
    [ManifestNo] NVARCHAR(255) NULL,
    [Processed] INT NOT NULL DEFAULT 0,
    [Reversed] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_SubcontractorZone] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [TransitDays] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_SubcontractorZoneLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SubcontractorZoneID] INT NOT NULL DEFAULT 0,
    [PostCodeID] INT NOT NULL DEFAULT 0,
    [DepotCode] NVARCHAR(255) NULL
)
GO
-- Fleet: linked fleet units, fuel transactions, items for attention, tyre types and repairs.
CREATE TABLE [FleetLinkLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FleetID] INT NOT NULL DEFAULT 0,
    [FleetLinkID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_FuelTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TransDate] DATETIME NULL,
    [FleetID] INT NOT NULL DEFAULT 0,
    [DistanceTravelled] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [TransNumber] NVARCHAR(255) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [PaymentTypeID] INT NOT NULL DEFAULT 0,
    [AccountCardID] INT NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0,
    [LocationDesc] NVARCHAR(255) NULL,
    [DepotID] INT NOT NULL DEFAULT 0,
    [RefNumber] NVARCHAR(255) NULL,
    [DriverID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ManifestJobType] INT NOT NULL DEFAULT 0,
    [IndicatedOdomKms] INT NOT NULL DEFAULT 0,
    [ActualOdomKms] INT NOT NULL DEFAULT 0,
    [FuelTypeID] INT NOT NULL DEFAULT 0,
    [Litres] FLOAT NOT NULL DEFAULT 0,
    [Price] FLOAT NOT NULL DEFAULT 0,
    [Discount] FLOAT NOT NULL DEFAULT 0,
    [Rebate] FLOAT NOT NULL DEFAULT 0,
    [TransFee] FLOAT NOT NULL DEFAULT 0,
    [TotalPrice] FLOAT NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(MAX) NULL,
    [Validated] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_ItemForAttention] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FleetID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [RequiredDate] DATETIME NULL,
    [CompletedDate] DATETIME NULL,
    [ItemDesc] NVARCHAR(255) NULL,
    [ItemDetail] NVARCHAR(255) NULL,
    [PriorityID] INT NOT NULL DEFAULT 0,
    [JobID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_TyreType] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProposedRetreadKMs] INT NOT NULL DEFAULT 0,
    [ProposedNewKMs] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [ManufacturerID] INT NOT NULL DEFAULT 0,
    [TyreSize] NVARCHAR(255) NULL,
    [Width] NVARCHAR(255) NULL,
    [RimSize] NVARCHAR(255) NULL,
    [Ply] INT NOT NULL DEFAULT 0,
    [Specifications] NVARCHAR(255) NULL,
    [MaxLoad] NVARCHAR(255) NULL,
    [TreadDepthNew] INT NOT NULL DEFAULT 0,
    [TreadDepthRenew] INT NOT NULL DEFAULT 0,
    [TreadPattern] NVARCHAR(255) NULL,
    [Cost] FLOAT NOT NULL DEFAULT 0,
    [RecPressure] INT NOT NULL DEFAULT 0,
    [RecNumRetreads] INT NOT NULL DEFAULT 0,
    [RotationInterval] INT NOT NULL DEFAULT 0,
    [ProposedCaseKMs] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [TMS_TyreRepairs] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RepairNo] NVARCHAR(255) NULL,
    [RepairType] INT NOT NULL DEFAULT 0,
    [TyreID] INT NOT NULL DEFAULT 0,
    [DepotID] INT NOT NULL DEFAULT 0,
    [RepairDate] DATETIME NULL,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedDate] DATETIME NULL,
    [EnteredBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [Repairer] NVARCHAR(255) NULL,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [RepairCost] FLOAT NOT NULL DEFAULT 0,
    [OtherCost] FLOAT NOT NULL DEFAULT 0,
    [CaseKms] FLOAT NOT NULL DEFAULT 0,
    [RetreadKms] FLOAT NOT NULL DEFAULT 0,
    [RetreadCount] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0
)
GO
-- Fatigue: night hours, the regulator's rules and the company's own, trip plans and their planned lines.
CREATE TABLE [TMS_FatigueSetup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StartNightWorkHour] DATETIME NULL,
    [FinishNightWorkHour] DATETIME NULL,
    [StartNightRestHour] DATETIME NULL,
    [FinishNightRestHour] DATETIME NULL,
    [LongHoursBaseFigure] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [TimeBeforeRest] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_FatigueRule] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LastUpdated] DATETIME NULL,
    [RuleNo] NVARCHAR(255) NULL,
    [TimePeriod] FLOAT NOT NULL DEFAULT 0,
    [MaxWork] FLOAT NOT NULL DEFAULT 0,
    [MaxLongHours] FLOAT NOT NULL DEFAULT 0,
    [MinTotalRest] FLOAT NOT NULL DEFAULT 0,
    [MinRestBlockLength] FLOAT NOT NULL DEFAULT 0,
    [NightRestFlag] INT NOT NULL DEFAULT 0,
    [MinConsecutiveDays] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [FatigueSchemeID] INT NOT NULL DEFAULT 0,
    [HoursBeforeFirst] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_CompanyFatigueRule] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RuleNo] NVARCHAR(255) NULL,
    [TimePeriod] FLOAT NOT NULL DEFAULT 0,
    [MaxWork] FLOAT NOT NULL DEFAULT 0,
    [MaxLongHours] FLOAT NOT NULL DEFAULT 0,
    [MinTotalRest] FLOAT NOT NULL DEFAULT 0,
    [MinRestBlockLength] FLOAT NOT NULL DEFAULT 0,
    [NightRestFlag] INT NOT NULL DEFAULT 0,
    [MinConsecutiveDays] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [FatigueSchemeID] INT NOT NULL DEFAULT 0,
    [HoursBeforeFirst] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_TripPlan] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DriverID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [TripPlanNo] NVARCHAR(255) NULL,
    [FromManifestID] INT NOT NULL DEFAULT 0,
    [ToManifestID] INT NOT NULL DEFAULT 0,
    [FromDepotID] INT NOT NULL DEFAULT 0,
    [ToDepotID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [CasualName] NVARCHAR(255) NULL,
    [CasualApprovedFlag] INT NOT NULL DEFAULT 0,
    [RouteCodeID] INT NOT NULL DEFAULT 0,
    [TotalKM] INT NOT NULL DEFAULT 0,
    [EstDrivingTime] FLOAT NOT NULL DEFAULT 0,
    [EstOtherTime] FLOAT NOT NULL DEFAULT 0,
    [EstTotalTripTime] FLOAT NOT NULL DEFAULT 0,
    [UseBFMFlag] INT NOT NULL DEFAULT 0,
    [TimeZoneID] INT NOT NULL DEFAULT 0,
    [EstStartDateTime] DATETIME NULL,
    [EstFinishDateTime] DATETIME NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [PrintedFlag] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [PlanBreachFlag] INT NOT NULL DEFAULT 0,
    [PlanCompBreachFlag] INT NOT NULL DEFAULT 0,
    [ActualBreachFlag] INT NOT NULL DEFAULT 0,
    [ActualCompBreachFlag] INT NOT NULL DEFAULT 0,
    [FleetRego] NVARCHAR(255) NULL,
    [FleetSleeperFlag] INT NOT NULL DEFAULT 0,
    [MedLicenceOverrideFlag] INT NOT NULL DEFAULT 0,
    [OverrideUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_TripPlanEstLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TripPlanID] INT NOT NULL DEFAULT 0,
    [LineTime] DATETIME NULL,
    [CompCompliesFlag] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [CompliesFlag] INT NOT NULL DEFAULT 0,
    [RuleID] INT NOT NULL DEFAULT 0,
    [BreakLength] FLOAT NOT NULL DEFAULT 0,
    [Location] NVARCHAR(255) NULL,
    [BreakTypeID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [BreachTime] DATETIME NULL
)
GO
-- Question sets drivers answer on devices, and the answers.
CREATE TABLE [TMS_Question] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Question] NVARCHAR(255) NULL,
    [ExpectedAnswer] NVARCHAR(255) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [AnswerRequiredFlag] INT NOT NULL DEFAULT 0,
    [IncorrectPrompt] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TMS_QuestionSet] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [QuestionSetID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_QuestionSetLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [LineNo] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_QAAnswer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [Latitude] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Longitude] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DriverID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [FleetID] INT NOT NULL DEFAULT 0,
    [TripPlanID] INT NOT NULL DEFAULT 0,
    [AnswerTime] DATETIME NULL,
    [SignatureImage] VARBINARY(MAX) NULL,
    [ReferenceType] INT NOT NULL DEFAULT 0,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [VehicleTypeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TMS_QAAnswerLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [QAAnswerID] INT NOT NULL DEFAULT 0,
    [QuestionSetLineID] INT NOT NULL DEFAULT 0,
    [QuestionSetLineNo] INT NOT NULL DEFAULT 0,
    [SpawnedFromQuestionID] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0,
    [Question] NVARCHAR(255) NULL,
    [AnswerType] INT NOT NULL DEFAULT 0,
    [AnswerText] NVARCHAR(255) NULL,
    [AnswerNumber] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DisplayOrder] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [FML_TSTimeCardUpdate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [ShiftStartDate] DATETIME NULL,
    [TimeCardsUpdatedFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_TSTimeCardUpdateDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FML_TSTimeCardUpdateID] INT NOT NULL DEFAULT 0,
    [MFG_TimeCardID] INT NOT NULL DEFAULT 0,
    [HoursAdded] FLOAT NOT NULL DEFAULT 0
)
GO
-- Trigger queues: changes logged against a record (a manifest line's new status: NewValue), and what has been done
-- with them, for consignments and manifest lines (one row an action, TriggerActionEnum), and the manifest lines'
-- changes consolidated a consignment and manifest at a time.
CREATE TABLE [TriggerQueue] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeEnum] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [FieldName] NVARCHAR(255) NULL,
    [OldValue] NVARCHAR(255) NULL,
    [NewValue] NVARCHAR(255) NULL,
    [NumField1] INT NOT NULL DEFAULT 0,
    [NumField2] INT NOT NULL DEFAULT 0,
    [NumField3] INT NOT NULL DEFAULT 0,
    [LogDateTime] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TriggerQueue_Consignment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TriggerQueueID] INT NOT NULL DEFAULT 0,
    [CompletedFlag] INT NOT NULL DEFAULT 0,
    [CompletedDateTime] DATETIME NULL
)
GO
CREATE TABLE [TriggerQueue_ManifestLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TriggerQueueID] INT NOT NULL DEFAULT 0,
    [ManifestLineID] INT NOT NULL DEFAULT 0,
    [TriggerActionEnum] INT NOT NULL DEFAULT 0,
    [CompletedFlag] INT NOT NULL DEFAULT 0,
    [CompletedDateTime] DATETIME NULL,
    [ConsolidationGUID] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TriggerQueue_ManifestLines_Consolidated] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsignmentID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [ManifestType] INT NOT NULL DEFAULT 0,
    [ItemsAffected] NVARCHAR(255) NULL,
    [StatusChangedDateTime] DATETIME NULL,
    [CompletedFlag] INT NOT NULL DEFAULT 0,
    [CompletedDateTime] DATETIME NULL,
    [ConsolidationGUID] NVARCHAR(255) NULL,
    [NewStatus] INT NOT NULL DEFAULT 0
)
GO
-- WELNEVIK registers: files of consignments sent, with their detail lines.
CREATE TABLE [WELNEVIKRegisterHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WELNEVIK_File] NVARCHAR(255) NULL,
    [WELNEVIK_Filename] NVARCHAR(255) NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [RegisterNo] NVARCHAR(255) NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [DateFrom] DATETIME NULL,
    [DateTo] DATETIME NULL,
    [TotalAmount] FLOAT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL
)
GO
CREATE TABLE [WELNEVIKRegisterDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WELNEVIKRegisterHeaderID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0
)
GO
-- The report designer (DWZ): builders with their views and fields, reports with columns and criteria, forms and overrides, views.
CREATE TABLE [DWZ_Builder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [UseManualSQLString] INT NOT NULL DEFAULT 0,
    [ManualSQLString] NVARCHAR(MAX) NULL,
    [dxFilterString] NVARCHAR(MAX) NULL,
    [sqlFilterString] NVARCHAR(MAX) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [IsModified] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DWZ_Builder_View] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [DWZBuilderID] INT NOT NULL DEFAULT 0,
    [ViewAlias] NVARCHAR(255) NULL,
    [ViewOrder] INT NOT NULL DEFAULT 0,
    [JoinType] INT NOT NULL DEFAULT 0,
    [JoinToViewID] INT NOT NULL DEFAULT 0,
    [JoinToField] NVARCHAR(255) NULL,
    [JoinFromField] NVARCHAR(255) NULL
)
GO
CREATE TABLE [DWZ_Builder_Field] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DWZBuilderID] INT NOT NULL DEFAULT 0,
    [DWZBuilderViewID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [FieldAlias] NVARCHAR(255) NULL,
    [IncludeInSearch] INT NOT NULL DEFAULT 0,
    [AdvancedSearchType] INT NOT NULL DEFAULT 0,
    [TotalPerPage] INT NOT NULL DEFAULT 0,
    [DefaultSearch] INT NOT NULL DEFAULT 0,
    [SupressInReport] INT NOT NULL DEFAULT 0,
    [FieldOrder] INT NOT NULL DEFAULT 0,
    [SortBy] INT NOT NULL DEFAULT 0,
    [SortAscending] INT NOT NULL DEFAULT 0,
    [SortOrder] INT NOT NULL DEFAULT 0,
    [Width] INT NOT NULL DEFAULT 0,
    [SqlDataType] INT NOT NULL DEFAULT 0,
    [IsVirtual] INT NOT NULL DEFAULT 0,
    [VirtualString] NVARCHAR(255) NULL,
    [DisplayFormat] NVARCHAR(255) NULL,
    [TotalFunction] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DWZ_Report] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DWZBuilderID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [OperatorType] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [IsModified] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [ExportHTML] INT NOT NULL DEFAULT 0,
    [ExportPDF] INT NOT NULL DEFAULT 0,
    [ExportTXT] INT NOT NULL DEFAULT 0,
    [ExportXLSX] INT NOT NULL DEFAULT 0,
    [ExportFilePath] NVARCHAR(255) NULL,
    [ExportFileName] NVARCHAR(255) NULL,
    [ExportTXTFieldSeperator] NVARCHAR(255) NULL,
    [ExportFileExtension] NVARCHAR(255) NULL,
    [ExportTXTFileIncludesHeaders] INT NOT NULL DEFAULT 0,
    [AutoRowHeight] INT NOT NULL DEFAULT 0,
    [FitColumnsToWindow] INT NOT NULL DEFAULT 0,
    [ShowGroupFooters] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DWZ_Report_Column] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DWZReportID] INT NOT NULL DEFAULT 0,
    [ColumnName] NVARCHAR(255) NULL,
    [AbsoluteIndex] INT NOT NULL DEFAULT 0,
    [VisibleIndex] INT NOT NULL DEFAULT 0,
    [ColumnTypeName] NVARCHAR(255) NULL,
    [FormatString] NVARCHAR(255) NULL,
    [GroupIndex] INT NOT NULL DEFAULT 0,
    [HeaderDisplayFormat] NVARCHAR(255) NULL,
    [HeaderSummaryType] INT NOT NULL DEFAULT 0,
    [HeaderFormat] NVARCHAR(255) NULL,
    [FooterName] NVARCHAR(255) NULL,
    [FooterSummaryType] INT NOT NULL DEFAULT 0,
    [FooterFormat] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [ColumnWidth] INT NOT NULL DEFAULT 0,
    [ColumnSummaryType] INT NOT NULL DEFAULT 0,
    [ColumnSummaryFormat] NVARCHAR(255) NULL,
    [Sortorder] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DWZ_Report_Criteria] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DWZReportID] INT NOT NULL DEFAULT 0,
    [IsMainCriteria] INT NOT NULL DEFAULT 0,
    [FieldAlias] NVARCHAR(255) NULL,
    [SearchTypeEnum] INT NOT NULL DEFAULT 0,
    [SearchString] NVARCHAR(255) NULL,
    [RangeFrom] NVARCHAR(255) NULL,
    [RangeTo] NVARCHAR(255) NULL,
    [UseFromDate] INT NOT NULL DEFAULT 0,
    [DateFrom] DATETIME NULL,
    [UseToDate] INT NOT NULL DEFAULT 0,
    [DateTo] DATETIME NULL,
    [SqlDataType] INT NOT NULL DEFAULT 0,
    [AdvancedSearchType] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DWZ_Form] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReportItemID] INT NOT NULL DEFAULT 0,
    [DWZBuilderID] INT NOT NULL DEFAULT 0,
    [DWZReportID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [TypeID] INT NOT NULL DEFAULT 0,
    [DataSourceTypeID] INT NOT NULL DEFAULT 0,
    [DataSourceName] NVARCHAR(255) NULL,
    [IsModified] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [DateUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [DesignFilterString] NVARCHAR(MAX) NULL,
    [DesignPreviewRows] INT NOT NULL DEFAULT 0,
    [NextFormID] INT NOT NULL DEFAULT 0,
    [ReportLayout] VARBINARY(MAX) NULL
)
GO
CREATE TABLE [DWZ_FormsOverride] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReportItemID] INT NOT NULL DEFAULT 0,
    [OverrideID] INT NOT NULL DEFAULT 0,
    [RefTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [DWZFormID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedDate] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdatedDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DWZ_View] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [SQL_Statement] NVARCHAR(MAX) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [DateEntered] DATETIME NULL
)
GO
-- Stored statements transport's jobs load by name, with their grid columns: a consignment's items with where each is
-- now (grdConsignmentItemLine: %CONNOTEID%), a pallet load's pallets with their products (grdPalletLoadProducts:
-- %PalletLoadID%), a trip plan's planned lines in the driver's time with their break type, whether they comply, the fatigue reason of a breach and its rule's period (grdTripPlanEst: %TripPlanID%, %TimeZoneID%, %LangID%), a work
-- diary's lines in the diary's time with the fatigue reason of a breach and its rule's period (grdWorkDiary: %WorkDiaryID%, %LangID%; its caller
-- adds the ORDER BY), the documents a sender/receiver has on a manifest to confirm before pickup or delivery (their
-- customer orders delivered to it, DocumentType 1, and stock orders picked up from it, 2, on the manifest's pickup and
-- backload lines; Notes names the document) (grdPrePickupDeliveryConfirmation_Lines: %ManifestID%, %SenderReceiverID%,
-- %LangID%).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('grdConsignmentItemLine',
 'SELECT I.[ID], I.[ConsignmentLineID], I.[ItemNo], I.[Items], I.[Pallets], I.[PalletSpaces], I.[Weight], I.[Cubic], I.[DGWeightValue], ISNULL(I.[Barcode], '''') AS [Barcode], I.[Barcode2D], I.[ArticleNumber], I.[LastScanDate], I.[PODID], I.[CustomerOrderLineID], I.[StockOrderLineID], I.[ChildCNItemLineID], L.[Description], P.[LocationReferenceTypeID], P.[LocationReferenceID] FROM [TMS_CNItemLine] AS I INNER JOIN [TMS_ConsignmentLine] AS L ON L.[ID] = I.[ConsignmentLineID] LEFT JOIN [TMS_ConsignmentPlanning] AS P ON P.[CNItemLineID] = I.[ID] AND P.[InActualFlag] = 1 AND P.[OutActualFlag] = 0 WHERE L.[ConsignmentID] = %CONNOTEID% ORDER BY L.[ID], I.[ItemNo]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A consignment''s items: %CONNOTEID% the consignment.', 'Consignment items'),
('grdPalletLoadProducts',
 'SELECT PLL.[ID], PLL.[PalletLoadID], PLL.[PackageID], PLL.[SalesOrderLineID], ISNULL(SOL.[SalesOrderID], 0) AS [SalesOrderID], PKG.[PalletNo], SOL.[ProductID], PRD.[Code] AS [ProductCode], PRD.[LongDescription] AS [ProductDesc], SOL.[QtyShipped] AS [Quantity], UOM.[Code] AS [UOMCode], NULL AS [MfgDate], NULL AS [UseByDate], SO.[OrderNo], SO.[DeliveryDate] AS [DateWanted], 0 AS [NumPallets] FROM [WMS_PalletLoadLine] AS PLL LEFT JOIN [WMS_Package] AS PKG ON PKG.[ID] = PLL.[PackageID] LEFT JOIN [SalesOrderLine] AS SOL ON SOL.[ID] = PLL.[SalesOrderLineID] LEFT JOIN [SalesOrder] AS SO ON SO.[ID] = SOL.[SalesOrderID] LEFT JOIN [Product] AS PRD ON PRD.[ID] = SOL.[ProductID] LEFT JOIN [ProdAltUOM] AS PAU ON PAU.[ID] = SOL.[ProductUOMID] LEFT JOIN [Param] AS UOM ON UOM.[ID] = PAU.[UOMID] WHERE PLL.[PalletLoadID] = %PalletLoadID% ORDER BY PKG.[PalletNo], PLL.[ID]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A pallet load''s lines: %PalletLoadID% the load; ProductID, OrderNo, DateWanted and NumPallets are what clsPalletLoad.ProcessPalletLines sums them by.', 'Pallet load products'),
('grdWorkDiary',
 'SELECT L.[ID], L.[WorkDiaryID], dbo.ConvertFromUTCDate(L.[LineTime], W.[TimeZoneID], TZ.[Offset], TZ.[DSTUsedFlag]) AS [LineTime], L.[Location], L.[Odometer], L.[FleetID], L.[RegistrationNo], L.[TripPlanID], L.[ManifestID], L.[Notes], L.[WorkingFlag], L.[BreachFlag], L.[CompBreachFlag], L.[RuleID], L.[ReasonID], ISNULL(R_ML.[Description], R.[Description]) AS [ReasonDesc], ISNULL(CASE WHEN L.[CompBreachFlag] = 1 THEN CFR.[TimePeriod] ELSE FR.[TimePeriod] END, 0) AS [TimePeriod], L.[PreTripAnswerID], L.[NonCompReasonID], L.[GPSWorkingFlag], L.[GPSLocation], L.[GPSOdometer], L.[ManualEditFlag], dbo.ConvertFromUTCDate(L.[GPSLineStartTime], W.[TimeZoneID], TZ.[Offset], TZ.[DSTUsedFlag]) AS [GPSLineStartTime], dbo.ConvertFromUTCDate(L.[GPSLineEndTime], W.[TimeZoneID], TZ.[Offset], TZ.[DSTUsedFlag]) AS [GPSLineEndTime], L.[GPSLineType] FROM [TMS_WorkDiaryLine] AS L INNER JOIN [TMS_WorkDiary] AS W ON W.[ID] = L.[WorkDiaryID] LEFT JOIN [TimeZone] AS TZ ON TZ.[ID] = W.[TimeZoneID] LEFT JOIN [Param] AS R ON R.[ID] = L.[ReasonID] LEFT JOIN [Param_ML] AS R_ML ON R_ML.[ParamID] = R.[ID] AND R_ML.[LanguageID] = %LangID% LEFT JOIN [TMS_FatigueRule] AS FR ON FR.[ID] = L.[RuleID] LEFT JOIN [TMS_CompanyFatigueRule] AS CFR ON CFR.[ID] = L.[RuleID] WHERE L.[WorkDiaryID] = %WorkDiaryID%',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A work diary''s lines: %WorkDiaryID% the diary, %LangID% the language of the reason; ordered by its caller.', 'Work diary'),
('grdTripPlanEst',
 'SELECT E.[ID], E.[TripPlanID], dbo.ConvertFromUTCDate(E.[LineTime], TZ.[ID], TZ.[Offset], TZ.[DSTUsedFlag]) AS [LineTime], dbo.ConvertFromUTCDate(E.[LineTime], TZ.[ID], TZ.[Offset], TZ.[DSTUsedFlag]) AS [DispLineDate], dbo.ConvertFromUTCDate(E.[LineTime], TZ.[ID], TZ.[Offset], TZ.[DSTUsedFlag]) AS [DispLineTime], E.[Location], E.[BreakTypeID], ISNULL(BT_ML.[Description], ISNULL(BT.[Description], '''')) AS [BreakTypeDesc], E.[BreakLength], DATEADD(MINUTE, CAST(E.[BreakLength] * 60 AS INT), dbo.ConvertFromUTCDate(E.[LineTime], TZ.[ID], TZ.[Offset], TZ.[DSTUsedFlag])) AS [EndRestTime], E.[CompliesFlag], E.[CompCompliesFlag], ISNULL(YN_ML.[Description], ISNULL(YN.[Description], '''')) AS [ComplyDesc], E.[ReasonID], ISNULL(R_ML.[Description], ISNULL(R.[Description], '''')) AS [ReasonDesc], E.[Notes], E.[RuleID], CAST(ISNULL(CASE WHEN E.[CompCompliesFlag] = 0 THEN CFR.[TimePeriod] ELSE FR.[TimePeriod] END, 0) AS DECIMAL(18, 2)) AS [TimePeriod], dbo.ConvertFromUTCDate(E.[BreachTime], TZ.[ID], TZ.[Offset], TZ.[DSTUsedFlag]) AS [BreachTime] FROM [TMS_TripPlanEstLine] AS E LEFT JOIN [TimeZone] AS TZ ON TZ.[ID] = %TimeZoneID% LEFT JOIN [Param] AS BT ON BT.[ID] = E.[BreakTypeID] LEFT JOIN [Param_ML] AS BT_ML ON BT_ML.[ParamID] = BT.[ID] AND BT_ML.[LanguageID] = %LangID% LEFT JOIN [Param] AS YN ON YN.[Param] = ''YESNO'' AND YN.[NumField1] = E.[CompliesFlag] * E.[CompCompliesFlag] LEFT JOIN [Param_ML] AS YN_ML ON YN_ML.[ParamID] = YN.[ID] AND YN_ML.[LanguageID] = %LangID% LEFT JOIN [Param] AS R ON R.[ID] = E.[ReasonID] LEFT JOIN [Param_ML] AS R_ML ON R_ML.[ParamID] = R.[ID] AND R_ML.[LanguageID] = %LangID% LEFT JOIN [TMS_FatigueRule] AS FR ON FR.[ID] = E.[RuleID] LEFT JOIN [TMS_CompanyFatigueRule] AS CFR ON CFR.[ID] = E.[RuleID] WHERE E.[TripPlanID] = %TripPlanID% ORDER BY E.[LineTime]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A trip plan''s planned lines: %TripPlanID% the plan, %TimeZoneID% the driver''s time zone, %LangID% the language of the descriptions.', 'Trip plan'),
('grdPrePickupDeliveryConfirmation_Lines',
 'SELECT DISTINCT 1 AS [DocumentType], CO.[ID] AS [DocumentID], C.[ID] AS [ConsignmentID], C.[Consignment_Number], ''Cust. Order '' + CO.[OrderNo] + ''-'' + CO.[BackOrderNo] AS [Notes] FROM [TMS_ManifestLine] AS ML INNER JOIN [TMS_CNItemLine] AS CNIL ON CNIL.[ID] = ML.[CNItemLineID] INNER JOIN [CustomerOrderLine] AS COL ON COL.[ID] = CNIL.[CustomerOrderLineID] INNER JOIN [CustomerOrder] AS CO ON CO.[ID] = COL.[CustomerOrderID] INNER JOIN [TMS_Consignment] AS C ON C.[ID] = ML.[ConsignmentID] WHERE ML.[ManifestID] = %ManifestID% AND ML.[ManifestType] IN (1, 9) AND CNIL.[CustomerOrderLineID] > 0 AND C.[ReceiverID] = %SenderReceiverID% UNION SELECT DISTINCT 2, SO.[ID], C.[ID], C.[Consignment_Number], ''Stock Order '' + ISNULL(SO.[OrderNo], '''') + ''-'' + ISNULL(SO.[BackOrderNo], '''') FROM [TMS_ManifestLine] AS ML INNER JOIN [TMS_CNItemLine] AS CNIL ON CNIL.[ID] = ML.[CNItemLineID] INNER JOIN [StockOrderLine] AS SOL ON SOL.[ID] = CNIL.[StockOrderLineID] INNER JOIN [StockOrder] AS SO ON SO.[ID] = SOL.[StockOrderID] INNER JOIN [TMS_Consignment] AS C ON C.[ID] = ML.[ConsignmentID] WHERE ML.[ManifestID] = %ManifestID% AND ML.[ManifestType] IN (1, 9) AND CNIL.[StockOrderLineID] > 0 AND C.[SenderID] = %SenderReceiverID% ORDER BY [Consignment_Number], [DocumentType], [DocumentID]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A sender/receiver''s documents to confirm on a manifest: %ManifestID% the manifest, %SenderReceiverID% the sender/receiver, %LangID% the language.', 'Pre-pickup/delivery confirmation')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth])
VALUES ('grdConsignmentItemLine', 'ItemNo', 'Item', '', 1, 50), ('grdConsignmentItemLine', 'Description', 'Description', '', 2, 200),
       ('grdConsignmentItemLine', 'Barcode', 'Barcode', '', 3, 150), ('grdConsignmentItemLine', 'Weight', 'Weight', 'N2', 4, 80),
       ('grdConsignmentItemLine', 'Cubic', 'Cubic', 'N3', 5, 80), ('grdConsignmentItemLine', 'LastScanDate', 'Last scan', 'g', 6, 120),
       ('grdPalletLoadProducts', 'PalletNo', 'Pallet', '', 1, 120), ('grdPalletLoadProducts', 'ProductCode', 'Product', '', 2, 100),
       ('grdPalletLoadProducts', 'ProductDesc', 'Description', '', 3, 200), ('grdPalletLoadProducts', 'Quantity', 'Quantity', 'N2', 4, 80),
       ('grdPalletLoadProducts', 'UOMCode', 'UOM', '', 5, 60),
       ('grdTripPlanEst', 'DispLineDate', 'Date', 'd', 1, 90), ('grdTripPlanEst', 'DispLineTime', 'Time', 't', 2, 60),
       ('grdTripPlanEst', 'Location', 'Location', '', 3, 200), ('grdTripPlanEst', 'BreakLength', 'Break (hours)', 'N2', 4, 80),
       ('grdTripPlanEst', 'Notes', 'Notes', '', 5, 200)
GO
CREATE TABLE [FMS_BankAccount_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [BSBNo] NVARCHAR(255) NULL,
    [AccountNo] NVARCHAR(255) NULL,
    [AccountName] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL
)
GO
-- ---- Subcontractor invoice upload: table type and procedure (office) ----
-- The rows clsTMS_SubcontractorInvoiceUpload.InsertSubcontractorInvoices(DataTable) sends as @SCUI: the public fields of
-- cls_TMS_SubcontractorInvoiceUpload in their order (a table-valued parameter's columns go by position).
CREATE TYPE [dbo].[TMS_SubcontractorInvoiceUploadType] AS TABLE (
    [ID] BIGINT NOT NULL,
    [SubcontractorCode] NVARCHAR(255) NULL,
    [InvoiceNo] NVARCHAR(255) NULL,
    [Charges] DECIMAL(18,4) NOT NULL,
    [UploadDateTime] DATETIME NULL,
    [ManifestNo] NVARCHAR(255) NULL,
    [Processed] INT NOT NULL,
    [ConsignmentNo] NVARCHAR(255) NULL,
    [Reversed] INT NOT NULL,
    [_SubcontractorID] BIGINT NULL,
    [_ConsignmentID] BIGINT NULL,
    [_ManifestID] BIGINT NULL,
    [_ImportErrors] NVARCHAR(MAX) NULL
)
GO
-- Stores an upload's rows as InsertSubcontractorInvoices(List) does: a row that reverses a stored upload (its ID, Reversed 1)
-- overwrites that row with the charge negated; every other row is added as an active charge (Reversed 0).
CREATE PROCEDURE [dbo].[InsertSubcontractorInvoices] @SCUI [dbo].[TMS_SubcontractorInvoiceUploadType] READONLY
AS
BEGIN
    UPDATE U SET [SubcontractorCode] = S.[SubcontractorCode], [InvoiceNo] = S.[InvoiceNo], [ConsignmentNo] = S.[ConsignmentNo], [Charges] = -S.[Charges],
        [UploadDateTime] = S.[UploadDateTime], [ManifestNo] = S.[ManifestNo], [Processed] = S.[Processed], [Reversed] = 1
    FROM [TMS_SubcontractorInvoiceUpload] AS U INNER JOIN @SCUI AS S ON S.[ID] = U.[ID]
    WHERE S.[ID] > 0 AND S.[Reversed] = 1
    INSERT INTO [TMS_SubcontractorInvoiceUpload] ([SubcontractorCode], [InvoiceNo], [ConsignmentNo], [Charges], [UploadDateTime], [ManifestNo], [Processed], [Reversed])
    SELECT [SubcontractorCode], [InvoiceNo], [ConsignmentNo], [Charges], [UploadDateTime], [ManifestNo], [Processed], 0
    FROM @SCUI
    WHERE NOT ([ID] > 0 AND [Reversed] = 1)
END
GO
-- ==== Warehouse (WMS, RMS, AMS): tables, functions, procedures and stored statements ====
-- Warehouse assets (AMS): asset products and their text by language, assets, sub-assets, asset transactions and depreciation.
CREATE TABLE [AMS_Product] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [BookDeprMethodID] INT NOT NULL DEFAULT 0,
    [BookDeprRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BookDeprYears] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxDeprMethodID] INT NOT NULL DEFAULT 0,
    [TaxDeprRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxDeprYears] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxSameAsBook] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [Manufacturer] NVARCHAR(255) NULL,
    [Brand] NVARCHAR(255) NULL,
    [Model] NVARCHAR(255) NULL,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [AMS_Product_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [AMS_ProductID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [Manufacturer] NVARCHAR(255) NULL,
    [Brand] NVARCHAR(255) NULL,
    [Model] NVARCHAR(255) NULL
)
GO
CREATE TABLE [AMS_Asset] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [AssetNo] NVARCHAR(255) NULL,
    [ParentID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0,
    [DepartmentID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [PurchaseDate] DATETIME NULL,
    [PurchaseCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ResidualValue] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DisposalDate] DATETIME NULL,
    [DisposalValue] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BookDeprMethodID] INT NOT NULL DEFAULT 0,
    [BookDeprRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BookDeprStartDate] DATETIME NULL,
    [BookDeprEndDate] DATETIME NULL,
    [BookDeprInitial] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BookDeprYTDInitial] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxSameAsBook] INT NOT NULL DEFAULT 0,
    [TaxDeprMethodID] INT NOT NULL DEFAULT 0,
    [TaxDeprRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxDeprStartDate] DATETIME NULL,
    [TaxDeprEndDate] DATETIME NULL,
    [TaxDeprInitial] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxDeprYTDInitial] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Barcode] NVARCHAR(255) NULL,
    [SerialNo1] NVARCHAR(255) NULL,
    [SerialNo2] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [AMS_SubAsset] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ParentID] INT NOT NULL DEFAULT 0,
    [AssetID] INT NOT NULL DEFAULT 0,
    [SubAssetNo] NVARCHAR(255) NULL,
    [AddedDate] DATETIME NULL,
    [RemovedDate] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [AMS_Transaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TypeID] INT NOT NULL DEFAULT 0,
    [TranDate] DATETIME NULL,
    [AssetID] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0,
    [DepartmentID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [PurchaseDate] DATETIME NULL,
    [PurchaseCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ResidualValue] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BookDeprMethodID] INT NOT NULL DEFAULT 0,
    [BookDeprRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BookDeprStartDate] DATETIME NULL,
    [BookDeprEndDate] DATETIME NULL,
    [BookDeprInitial] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxDeprMethodID] INT NOT NULL DEFAULT 0,
    [TaxDeprRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxDeprStartDate] DATETIME NULL,
    [TaxDeprEndDate] DATETIME NULL,
    [TaxDeprInitial] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [AMS_Depreciation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [AssetID] INT NOT NULL DEFAULT 0,
    [TranDate] DATETIME NULL,
    [DeprDate] DATETIME NULL,
    [GLYearID] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [BookDepr] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BookOverride] INT NOT NULL DEFAULT 0,
    [TaxDepr] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxOverride] INT NOT NULL DEFAULT 0,
    [IsDistributed] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
-- Barcodes: generated barcode numbers, barcode print definitions, barcode read layouts and barcodes scanned that matched nothing.
CREATE TABLE [BarcodeNumber] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Barcode] NVARCHAR(255) NULL,
    [WhenGenerated] DATETIME NULL
)
GO
CREATE TABLE [BarCodeInfo] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [Symbology] INT NOT NULL DEFAULT 0,
    [CharSet] INT NOT NULL DEFAULT 0,
    [AutoModule] INT NOT NULL DEFAULT 0,
    [ModuleWidth] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Orientation] INT NOT NULL DEFAULT 0,
    [Alignment] INT NOT NULL DEFAULT 0,
    [ShowText] INT NOT NULL DEFAULT 0,
    [ShowParentheses] INT NOT NULL DEFAULT 0,
    [Font] NVARCHAR(255) NULL,
    [FontSize] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FontStyle] INT NOT NULL DEFAULT 0,
    [TextAlignment] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [IsModified] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [BarCodeRead] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [LongDescription] NVARCHAR(255) NULL,
    [DefinitionDisplay] NVARCHAR(255) NULL,
    [MaxLength] INT NOT NULL DEFAULT 0,
    [MinLength] INT NOT NULL DEFAULT 0,
    [MapConstants] NVARCHAR(255) NULL,
    [MapFields] NVARCHAR(255) NULL,
    [CharForProduct] NVARCHAR(255) NULL,
    [CharForProductPart2] NVARCHAR(255) NULL,
    [CharForProductPart3] NVARCHAR(255) NULL,
    [CharForProductPart4] NVARCHAR(255) NULL,
    [CharForProductBarcode] NVARCHAR(255) NULL,
    [CharForBatchLot] NVARCHAR(255) NULL,
    [CharForBatchDate] NVARCHAR(255) NULL,
    [CharForSerialNo] NVARCHAR(255) NULL,
    [CharForGrade] NVARCHAR(255) NULL,
    [CharForUOM] NVARCHAR(255) NULL,
    [CharForQuantity] NVARCHAR(255) NULL,
    [CharForUseBy] NVARCHAR(255) NULL,
    [CanBeSupplierProductCode] INT NOT NULL DEFAULT 0,
    [CanBeCustomerProductCode] INT NOT NULL DEFAULT 0,
    [SpecificSupplierID] INT NOT NULL DEFAULT 0,
    [SpecificPrincipalID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [UnmatchedBarcodes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Barcode] NVARCHAR(255) NULL,
    [BarcodeScanLogID] INT NOT NULL DEFAULT 0,
    [ScanWhen] DATETIME NULL
)
GO
-- Products: alternative products, kit components, bin classes and a product's quantity per bin class, custom fields, descriptions and their websites, styles, principal field defaults.
CREATE TABLE [ProdAltProd] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [AltProdID] INT NOT NULL DEFAULT 0,
    [Rank] NVARCHAR(255) NULL,
    [IsAutoSubstitute] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ProdKitProd] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [KitProductID] INT NOT NULL DEFAULT 0,
    [KitQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Sequence] NVARCHAR(255) NULL,
    [KitProductGroupID] INT NOT NULL DEFAULT 0,
    [ShowOnReceipt] INT NOT NULL DEFAULT 0,
    [ExcludeFromSalesStats] INT NOT NULL DEFAULT 0,
    [Mandatory] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_BinClass] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BinTypeID] INT NOT NULL DEFAULT 0,
    [Length] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Volume] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Warning] INT NOT NULL DEFAULT 0,
    [VolumeWarning] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [WeightWarning] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TemperatureZoneID] INT NOT NULL DEFAULT 0,
    [AccessRatingID] INT NOT NULL DEFAULT 0,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [MaximumProducts] INT NOT NULL DEFAULT 0,
    [MaxVolumeFillPercent] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MaxWeightFillPercent] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [StorageType] INT NOT NULL DEFAULT 0,
    [WarnNotEmpty] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ProductBinClass] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [BinClassID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ProductCustomField] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [CustomField1] NVARCHAR(255) NULL,
    [CustomField2] NVARCHAR(255) NULL,
    [CustomField3] NVARCHAR(255) NULL,
    [CustomField4] NVARCHAR(255) NULL,
    [CustomField5] NVARCHAR(255) NULL,
    [CustomField6] NVARCHAR(255) NULL,
    [CustomField7] NVARCHAR(255) NULL,
    [CustomField8] NVARCHAR(255) NULL,
    [CustomField9] NVARCHAR(255) NULL,
    [CustomField10] NVARCHAR(255) NULL,
    [CustomField11] NVARCHAR(255) NULL,
    [CustomField12] NVARCHAR(255) NULL,
    [CustomField13] NVARCHAR(255) NULL,
    [CustomField14] NVARCHAR(255) NULL,
    [CustomField15] NVARCHAR(255) NULL,
    [CustomField16] NVARCHAR(255) NULL,
    [CustomField17] NVARCHAR(255) NULL,
    [CustomField18] NVARCHAR(255) NULL,
    [CustomField19] NVARCHAR(255) NULL,
    [CustomField20] NVARCHAR(255) NULL,
    [CustomField21] NVARCHAR(255) NULL,
    [CustomField22] NVARCHAR(255) NULL,
    [CustomField23] NVARCHAR(255) NULL,
    [CustomField24] NVARCHAR(255) NULL,
    [CustomField25] NVARCHAR(255) NULL,
    [CustomField26] NVARCHAR(255) NULL,
    [CustomField27] NVARCHAR(255) NULL,
    [CustomField28] NVARCHAR(255) NULL,
    [CustomField29] NVARCHAR(255) NULL,
    [CustomField30] NVARCHAR(255) NULL,
    [CustomField31] NVARCHAR(255) NULL,
    [CustomField32] NVARCHAR(255) NULL,
    [CustomField33] NVARCHAR(255) NULL,
    [CustomField34] NVARCHAR(255) NULL,
    [CustomField35] NVARCHAR(255) NULL,
    [CustomField36] NVARCHAR(255) NULL,
    [CustomField37] NVARCHAR(255) NULL,
    [CustomField38] NVARCHAR(255) NULL,
    [CustomField39] NVARCHAR(255) NULL,
    [CustomField40] NVARCHAR(255) NULL
)
GO
CREATE TABLE [ProductDescription] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductDescriptionTypeID] INT NOT NULL DEFAULT 0,
    [FileTypeEnum] INT NOT NULL DEFAULT 0,
    [FileContents] NVARCHAR(255) NULL,
    [SEOTitle] NVARCHAR(255) NULL,
    [SEODescription] NVARCHAR(255) NULL
)
GO
CREATE TABLE [ProductWebsite] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [WebsiteID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ProductStyle] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_PrincipalProdFieldDefault] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [FieldID] INT NOT NULL DEFAULT 0,
    [ValueID] INT NOT NULL DEFAULT 0
)
GO
-- Product warehouses: bin ranges, pick faces and the pick method order of each principal; area text by language.
CREATE TABLE [WMS_ProdWHBinRange] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductWarehouseID] INT NOT NULL DEFAULT 0,
    [Ranking] INT NOT NULL DEFAULT 0,
    [BinLocationFromID] INT NOT NULL DEFAULT 0,
    [BinLocationToID] INT NOT NULL DEFAULT 0,
    [MinStockLevel] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MaxStockLevel] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReplenishMethodID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ProdWHPickFace] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductWarehouseID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [MinQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MaxQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PickMethodPriority] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickMethodID] INT NOT NULL DEFAULT 0,
    [PickMethodEnum] INT NOT NULL DEFAULT 0,
    [Ranking] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_WHArea_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WMS_WHAreaID] INT NOT NULL,
    [LanguageID] INT NOT NULL,
    [AreaCode] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
-- Containers and their product lines, and the containers a batch card uses (shared with manufacturing).
CREATE TABLE [FML_BatchCardContainer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [ContainerID] INT NOT NULL DEFAULT 0,
    [Qty] INT NOT NULL DEFAULT 0,
    [QtyCompleted] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [FML_Container] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Capacity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Type] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [KiloCapacityFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_ContainerLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ContainerID] INT NOT NULL DEFAULT 0
)
GO
-- Records storage (RMS): records, their contents and actions, transfers, pick and putaway requests, storage units and their carriages.
CREATE TABLE [RMS_Records] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RecordNo] NVARCHAR(255) NULL,
    [Title] NVARCHAR(255) NULL,
    [Subject] NVARCHAR(255) NULL,
    [Reference] NVARCHAR(255) NULL,
    [ParentID] INT NOT NULL DEFAULT 0,
    [ActStatusID] INT NOT NULL DEFAULT 0,
    [CurStatusID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0,
    [SignoutID] INT NOT NULL DEFAULT 0,
    [DueDate] DATETIME NULL,
    [RecordTypeID] INT NOT NULL DEFAULT 0,
    [ProjectID] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [ClassificationID] INT NOT NULL DEFAULT 0,
    [OwnerID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [DisposalID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [SecurityLevelID] INT NOT NULL DEFAULT 0,
    [Creator] NVARCHAR(255) NULL,
    [BarCode] NVARCHAR(255) NULL,
    [RFID] NVARCHAR(255) NULL,
    [Tab1ID] INT NOT NULL DEFAULT 0,
    [Tab2ID] INT NOT NULL DEFAULT 0,
    [Tab3ID] INT NOT NULL DEFAULT 0,
    [Tab4ID] INT NOT NULL DEFAULT 0,
    [Tab5ID] INT NOT NULL DEFAULT 0,
    [UserField1ID] INT NOT NULL DEFAULT 0,
    [UserField2ID] INT NOT NULL DEFAULT 0,
    [UserField3ID] INT NOT NULL DEFAULT 0,
    [UserField4ID] INT NOT NULL DEFAULT 0,
    [UserField5ID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [ReservationID] INT NOT NULL DEFAULT 0,
    [RecordImage] VARBINARY(MAX) NULL,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [RMS_Contents] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RecordID] INT NOT NULL DEFAULT 0,
    [ContentTypeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [RMS_Actions] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RecordID] INT NOT NULL DEFAULT 0,
    [ActionID] INT NOT NULL DEFAULT 0,
    [ScheduledDate] DATETIME NULL,
    [Comments] NVARCHAR(MAX) NULL,
    [ActionUserID] INT NOT NULL DEFAULT 0,
    [ActionDate] DATETIME NULL,
    [AuthoriseUserID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [RMS_Transfers] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RecordID] INT NOT NULL DEFAULT 0,
    [OldWarehouseID] INT NOT NULL DEFAULT 0,
    [NewWarehouseID] INT NOT NULL DEFAULT 0,
    [OldLocationID] INT NOT NULL DEFAULT 0,
    [NewLocationID] INT NOT NULL DEFAULT 0,
    [TransferDate] DATETIME NULL,
    [CompletionDate] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [Status] INT NOT NULL DEFAULT 0,
    [Descendants] INT NOT NULL DEFAULT 0,
    [ParentTfrID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [Details] NVARCHAR(255) NULL
)
GO
CREATE TABLE [RMS_PickPutaway] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RecordID] INT NOT NULL DEFAULT 0,
    [PickPutAwayType] INT NOT NULL DEFAULT 0,
    [PickTypeID] INT NOT NULL DEFAULT 0,
    [Status] INT NOT NULL DEFAULT 0,
    [RecStatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [RMS_StorageUnit] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [LocalPort] NVARCHAR(255) NULL,
    [RemoteIPAddress] NVARCHAR(255) NULL,
    [RemotePort] INT NOT NULL DEFAULT 0,
    [Carriages] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [Split] INT NOT NULL DEFAULT 0,
    [StartCarriage] INT NOT NULL DEFAULT 0,
    [LockedCount] INT NOT NULL DEFAULT 0,
    [CarriageLocked] INT NOT NULL DEFAULT 0,
    [AisleOpen] INT NOT NULL DEFAULT 0,
    [ConnectionMessage] INT NOT NULL DEFAULT 0,
    [SecureUnit] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [RMS_StorageUnitLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StorageUnitID] INT NOT NULL DEFAULT 0,
    [CarriageNo] INT NOT NULL DEFAULT 0,
    [CarriageType] INT NOT NULL DEFAULT 0,
    [AisleNo] INT NOT NULL DEFAULT 0,
    [Available] INT NOT NULL DEFAULT 0
)
GO
-- Stock orders (receipts): lines, batch details, packages, extra charges, import exceptions and pre-planned bins.
CREATE TABLE [StockOrderLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LineNumber] NVARCHAR(255) NULL,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OriginalDate] DATETIME NULL,
    [ShippingDate] DATETIME NULL,
    [LineStatusID] INT NOT NULL DEFAULT 0,
    [ETADate] DATETIME NULL,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [JobNoID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [OrigStockOrderLineID] INT NOT NULL DEFAULT 0,
    [ServiceQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ServiceID] INT NOT NULL DEFAULT 0,
    [ServiceRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [FixedServiceAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ServiceUOMID] INT NOT NULL DEFAULT 0,
    [LineExtendedCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NULL,
    [GMPurchaseOrderID] INT NOT NULL DEFAULT 0,
    [CustomerLineRef] NVARCHAR(255) NULL,
    [CustomerOrderedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CustomerOrderedProductCode] NVARCHAR(255) NULL,
    [ManualOverride] INT NOT NULL DEFAULT 0,
    [UnitSell] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CustomerPONumber] NVARCHAR(255) NULL,
    [CustomerProductCode] NVARCHAR(255) NULL,
    [CustomerLineNo] NVARCHAR(255) NULL,
    [IsReceiveZero] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockOrderBatchDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [StockOrderLineID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [QtyBackOrder] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyConfirmed] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [ScannedFlag] INT NOT NULL DEFAULT 0,
    [PDAQtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [IncludeSlipSheet] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockOrderPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockOrderExtraCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargePriority] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTaxID] INT NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(MAX) NULL,
    [ManualOverride] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [AutoPopulated] INT NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] INT NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockOrderImportException] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [RawDataLine] NVARCHAR(255) NULL,
    [ErrorMessage] NVARCHAR(255) NULL,
    [FileName] NVARCHAR(255) NULL,
    [LogWhen] DATETIME NULL,
    [ExceptionTypeID] INT NOT NULL DEFAULT 0,
    [IsExceptionCleared] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockOrderPrePlanning] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderLineID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
-- Stock regrades and re-orders: regrade headers and lines; re-order runs, their warehouses, lines and the documents made from them.
CREATE TABLE [StockRegrade] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RegradeNo] NVARCHAR(255) NULL,
    [RegradeDate] DATETIME NULL,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [MFGJobID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL
)
GO
CREATE TABLE [StockRegradeLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RegradeID] INT NOT NULL DEFAULT 0,
    [LineNumber] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(255) NULL,
    [MfgDate] DATETIME NULL,
    [UseByDate] DATETIME NULL,
    [OldGradeID] INT NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [NewGradeID] INT NOT NULL DEFAULT 0,
    [SOHRegradeQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [PackageID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockReOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockReOrderNo] NVARCHAR(255) NULL,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ProductTypeID] INT NOT NULL DEFAULT 0,
    [ReportGroupID] INT NOT NULL DEFAULT 0,
    [ServiceJobID] INT NOT NULL DEFAULT 0,
    [DepartmentID] INT NOT NULL DEFAULT 0,
    [IncludeChildDepartmentsFlag] INT NOT NULL DEFAULT 0,
    [ProductStyleID] INT NOT NULL DEFAULT 0,
    [IsReplenishFlag] INT NOT NULL DEFAULT 0,
    [SourceWarehouseID] INT NOT NULL DEFAULT 0,
    [IncludeOnlySourceAvailQty] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [IsTemplate] INT NOT NULL DEFAULT 0,
    [TemplateID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [DateGenerated] DATETIME NULL,
    [IncludeZeroReOrder] INT NOT NULL DEFAULT 0,
    [ReplenishToMax] INT NOT NULL DEFAULT 0,
    [AllocateOverMax] INT NOT NULL DEFAULT 0,
    [UseShippingUOMFlag] INT NOT NULL DEFAULT 0,
    [ActiveStockOnly] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockReOrderWarehouse] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockReOrderID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockReOrderLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockReOrderID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [OrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [CostPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PurchaseUOMID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ManuallyAddedLine] INT NOT NULL DEFAULT 0,
    [StorageUOMID] INT NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [InTransitQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CommittedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OnOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MinStockLevel] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MaxStockLevel] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CalcReorder] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [StorageConversion] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [StorageQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SourceSOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SourceAvailQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OrdersOnTheWay] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [WIPQty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StockReOrderDocuments] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockReOrderID] INT NOT NULL DEFAULT 0,
    [DocumentID] INT NOT NULL DEFAULT 0,
    [DocumentTypeID] INT NOT NULL DEFAULT 0
)
GO
-- Stocktakes and cycle counts: departments counted, work in progress affected, cycle count summaries, categories, setup, counting days, counts and their products.
CREATE TABLE [WMS_Department] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [ParentDepartmentID] INT NOT NULL DEFAULT 0,
    [CanContainProductFlag] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StocktakeDepartment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StocktakeID] INT NOT NULL DEFAULT 0,
    [DepartmentID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StocktakeWIPAffected] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StocktakeID] INT NOT NULL DEFAULT 0,
    [StocktakeLineID] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [JobID] INT NOT NULL DEFAULT 0,
    [AlterQty] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [StocktakeCycleCountSummary] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [StocktakeID] INT NOT NULL DEFAULT 0,
    [SystemQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CountQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [VariancePerc] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_CycleCountCategory] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [MinCounts] INT NOT NULL DEFAULT 0,
    [MinDespatches] INT NOT NULL DEFAULT 0,
    [NumOutsideVarianceCounts] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [IsDefault] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_CycleCountSetup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CycleLength] INT NOT NULL DEFAULT 0,
    [DefaultCategoryID] INT NOT NULL DEFAULT 0,
    [NumMonthsAnalysis] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [UngradedOnlyFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_CycleCountDays] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [MondayFlag] INT NOT NULL DEFAULT 0,
    [TuesdayFlag] INT NOT NULL DEFAULT 0,
    [WednesdayFlag] INT NOT NULL DEFAULT 0,
    [ThursdayFlag] INT NOT NULL DEFAULT 0,
    [FridayFlag] INT NOT NULL DEFAULT 0,
    [SaturdayFlag] INT NOT NULL DEFAULT 0,
    [SundayFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_CycleCountHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CountNumber] NVARCHAR(255) NULL,
    [CountDate] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [UngradedOnlyFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_CycleCountLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CycleCountID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0
)
GO
-- Package numbers (pre-printed or generated labels for packages and pallets).
CREATE TABLE [WMS_PackageNumber] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PackageNumber] NVARCHAR(255) NULL,
    [BarCode] NVARCHAR(255) NULL,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [PackageID] INT NOT NULL DEFAULT 0,
    [PrefixID] INT NOT NULL DEFAULT 0,
    [ReservedUserID] INT NOT NULL DEFAULT 0
)
GO
-- Stock snapshots (storage charging), valuations (with the list prices they read), revaluations and stock cost distribution.
CREATE TABLE [WMS_StockSnapshot] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EffectiveDate] DATETIME NULL,
    [DateGenerated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [TotalDGPalletsCalc] INT NOT NULL DEFAULT 0,
    [TotalDGPalletsActual] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalNonDGPalletsCalc] INT NOT NULL DEFAULT 0,
    [TotalNonDGPalletsActual] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ServiceChargeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockSnapshotPrincipal] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockSnapshotID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [GeneratedDate] DATETIME NULL,
    [TotalDGPalletsCalc] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalDGPalletsActual] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalNonDGPalletsCalc] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalNonDGPalletsActual] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ServiceChargeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockSnapshotDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockSnapshotID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [GradeID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [UOMID] INT NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DGFlag] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [Volume] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DespatchSOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [CalcPallets] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DespatchPallets] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReceiptDate] DATETIME NULL,
    [BinClassID] INT NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [ReceiverID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockSnapshotDetailPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockSnapshotID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockSnapshotSummary] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockSnapshotID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Pallets] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargePallets] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DespPallets] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DespChargePallets] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DGStorageFlag] INT NOT NULL DEFAULT 0,
    [BinCount] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [PalletTypeID] INT NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [TotalCubic] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [BinClassID] INT NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockSnapshotExtraCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockSnapshotID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [UOMID] INT NOT NULL DEFAULT 0,
    [TotalCubic] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockSnapshotTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockSnapshotID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(255) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TransactionDate] DATETIME NULL,
    [TransactionType] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [TransactionQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DocumentDate] DATETIME NULL,
    [UseByDate] DATETIME NULL,
    [MFGDate] DATETIME NULL,
    [Reference] NVARCHAR(255) NULL,
    [PackageID] INT NOT NULL DEFAULT 0,
    [ReferenceDetailLineID] INT NOT NULL DEFAULT 0,
    [NonTraceSerialBatch] NVARCHAR(255) NULL
)
GO
CREATE TABLE [ProductPriceLevel] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [PriceLevelID] INT NOT NULL DEFAULT 0,
    [EffectiveDate] DATETIME NULL,
    [Price] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockValuation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ValuationDate] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [Lastupdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [StocktakeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockValuationDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [WIPQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [StockValuationID] INT NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ListPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReceiptDate] DATETIME NULL
)
GO
CREATE TABLE [WMS_StockValuationBatchBin] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockValuationID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [GradeID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ReceiptDate] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockRevaluation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [PrevCostPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UpdatedBy] INT NOT NULL DEFAULT 0,
    [UpdatedDate] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [SOHQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [NewCostPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StockDistribution] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [DocumentType] INT NOT NULL DEFAULT 0,
    [DocumentID] INT NOT NULL DEFAULT 0,
    [DocumentDate] DATETIME NULL,
    [DistributedAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [NeedsRedistributionFlag] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID(),
    [UpdateDateTimeOffset] DATETIMEOFFSET NULL
)
GO
-- Storage charges and consolidated charges: headers, per-day details and summaries, the service charges made from them.
CREATE TABLE [WMS_StorageCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StorageChargeNo] NVARCHAR(255) NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [StartDate] DATETIME NULL,
    [EndDate] DATETIME NULL,
    [ServiceChargeID] INT NOT NULL DEFAULT 0,
    [TotalBinDays] INT NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [MultipleServiceCharges] INT NOT NULL DEFAULT 0,
    [CalculationMethod] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StorageChargeDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StorageChargeID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [BinTypeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeFlag] INT NOT NULL DEFAULT 0,
    [ChargeByStorageUOMID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StorageChargeSummary] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StorageChargeID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [BinTypeID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [NumBins] INT NOT NULL DEFAULT 0,
    [ChargeQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeByStorageUOMID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_StorageCharge_ServiceCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StorageChargeID] INT NOT NULL DEFAULT 0,
    [ServiceChargeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ConsolCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChargeNo] NVARCHAR(255) NULL,
    [FromDate] DATETIME NULL,
    [ToDate] DATETIME NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ServiceChargeID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ConsolChargeDoc] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ConsolChargeID] INT NOT NULL DEFAULT 0,
    [DocumentID] INT NOT NULL DEFAULT 0,
    [DocumentType] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ConsolChargeSummary] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ConsolChargeID] INT NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
-- (issue 14 writes here)
-- Product functions other areas call: a product's cost on a date (its latest ProductCost row on or
-- before the date), a quantity in a product unit (UNIT_OF_MEASURE row; a unit with no ProdAltUOM row, as the stock unit, counts one for one) converted to stock on hand
-- units, and a product's shelf life in days (ShelfLifeInterval of the INTERVAL row ShelfLifeIntervalID,
-- whose NumField1 is 1 day, 2 week, 3 month, 4 year).
CREATE FUNCTION dbo.GetProductCost (@ProductID INT, @CostDate DATETIME)
RETURNS DECIMAL(18,6)
AS
BEGIN
    RETURN ISNULL((SELECT TOP 1 [CostPrice] FROM [ProductCost]
                   WHERE [ProductID] = @ProductID AND [EffectiveDate] <= @CostDate
                   ORDER BY [EffectiveDate] DESC, [ID] DESC), 0)
END
GO
CREATE FUNCTION dbo.ConvertToProductUOM (@ProductID INT, @UOMID INT, @Qty DECIMAL(18,6))
RETURNS DECIMAL(18,6)
AS
BEGIN
    RETURN @Qty * ISNULL((SELECT TOP 1 [ConversionQty] FROM [ProdAltUOM]
                          WHERE [ProductID] = @ProductID AND [UOMID] = @UOMID
                          ORDER BY [ID]), 1)
END
GO
CREATE FUNCTION dbo.GetProductShelfLifeDays (@ProductID INT)
RETURNS INT
AS
BEGIN
    RETURN ISNULL((SELECT CASE P_Interval.[NumField1]
                              WHEN 1 THEN [Product].[ShelfLifeInterval]
                              WHEN 2 THEN 7 * [Product].[ShelfLifeInterval]
                              WHEN 3 THEN DATEDIFF(dd, GETDATE(), DATEADD(mm, [Product].[ShelfLifeInterval], GETDATE()))
                              WHEN 4 THEN DATEDIFF(dd, GETDATE(), DATEADD(yy, [Product].[ShelfLifeInterval], GETDATE()))
                              ELSE 0 END
                   FROM [Product]
                   LEFT JOIN [Param] AS P_Interval ON P_Interval.[ID] = [Product].[ShelfLifeIntervalID]
                   WHERE [Product].[ID] = @ProductID), 0)
END
GO
-- Receipt and batch card labels: a product's allergens, and for a made product (MakeItem) its components'
-- allergens, as one text. Nothing in src/ keeps allergens (no table, column or parameter holds them), so
-- every product has none and the labels print an empty Allergens field.
CREATE FUNCTION dbo.GetProductAllergens (@ProductID INT)
RETURNS NVARCHAR(MAX)
AS
BEGIN
    RETURN NULL
END
GO
CREATE FUNCTION dbo.GetProductComponentAllergens (@ProductID INT)
RETURNS NVARCHAR(MAX)
AS
BEGIN
    RETURN NULL
END
GO
-- Records storage: a record's descendants (RecordID, their ParentID and depth below the record, 1 for its
-- children), its level (1 for a record without parent), the deepest level below it, the deepest level
-- reached under it, and the level its deepest descendant would reach if it were placed under a new parent.
CREATE FUNCTION dbo.RMS_GetDescendants (@RecordID INT, @Level INT)
RETURNS TABLE
AS
RETURN
    WITH Descendants ([RecordID], [ParentID], [RecordLevel]) AS (
        SELECT [ID], [ParentID], @Level + 1 FROM [RMS_Records] WHERE [ParentID] = @RecordID AND [ID] <> @RecordID
        UNION ALL
        SELECT [RMS_Records].[ID], [RMS_Records].[ParentID], Descendants.[RecordLevel] + 1
        FROM [RMS_Records] INNER JOIN Descendants ON [RMS_Records].[ParentID] = Descendants.[RecordID]
    )
    SELECT [RecordID], [ParentID], [RecordLevel] FROM Descendants
GO
CREATE FUNCTION dbo.RMS_GetLevel (@RecordID INT)
RETURNS INT
AS
BEGIN
    DECLARE @RecordLevel INT
    SELECT @RecordLevel = COUNT(*) + 1 FROM [RMS_Records] AS Ancestor
    CROSS APPLY dbo.RMS_GetDescendants(Ancestor.[ID], 0) AS Descendant
    WHERE Descendant.[RecordID] = @RecordID
    RETURN @RecordLevel
END
GO
CREATE FUNCTION dbo.RMS_GetMaxDescLevel (@RecordID INT)
RETURNS INT
AS
BEGIN
    RETURN ISNULL((SELECT MAX([RecordLevel]) FROM dbo.RMS_GetDescendants(@RecordID, 0)), 0)
END
GO
CREATE FUNCTION dbo.RMS_GetMaxLevel (@RecordID INT)
RETURNS INT
AS
BEGIN
    RETURN dbo.RMS_GetLevel(@RecordID) + dbo.RMS_GetMaxDescLevel(@RecordID)
END
GO
CREATE FUNCTION dbo.RMS_CheckNewLevel (@ParentID INT, @RecordID INT)
RETURNS INT
AS
BEGIN
    RETURN dbo.RMS_GetLevel(@ParentID) + 1 + dbo.RMS_GetMaxDescLevel(@RecordID)
END
GO
-- Stocktakes: the stock a stocktake counts (one row a batch bin of the warehouse that passes the stocktake's
-- selection), with ConflictFlag 1 where another stocktake holds the stock (ConflictStocktakeID) and 2 where
-- some of it is reserved; the products that open documents need until a date; a stock transaction applied
-- to the bin, batch and warehouse stock it names; and each stocktake line's count set to the sum of its counts.
CREATE FUNCTION dbo.GetStocktakeStock (@WarehouseID INT, @PrincipalID INT, @ProductID INT, @ProductGroupID INT,
    @ReportGroupID INT, @CustomerID INT, @OnlyOwnStock INT, @BinLocationID_From INT, @BinLocationID_To INT,
    @AreaID INT, @DoNotCountWIP INT, @AisleFrom INT, @AisleTo INT, @FinishedStock INT, @ZeroStockFlag INT,
    @ZeroStockSinceDate DATETIME)
RETURNS TABLE
AS
RETURN (
    SELECT BB.[ID] AS [WHBatchBinID], BB.[SOHQty], BB.[Serial_Batch],
           CASE WHEN BB.[InStockTake] = 1 THEN 1 WHEN BB.[ReservedQty] <> 0 THEN 2 ELSE 0 END AS [ConflictFlag],
           CASE WHEN BB.[InStockTake] = 1 THEN ISNULL((SELECT MAX(SL.[StocktakeID]) FROM [StocktakeLine] AS SL WHERE SL.[WHBatchBinID] = BB.[ID]), 0) ELSE 0 END AS [ConflictStocktakeID],
           BB.[ReservedQty], BB.[PrincipalID], BB.[ProductID], BB.[BinLocationID], BB.[WarehouseID], BB.[GradeID],
           BB.[UseByDate], BB.[MfgDate], 0 AS [JobID], 0 AS [BatchCardID], 0 AS [WIPStock], 0 AS [PackageID],
           BB.[SOHQty] AS [LooseStockQty], 0 AS [WIPQty]
    FROM [WMS_ProdWHBatchBin] AS BB
    INNER JOIN [Product] ON [Product].[ID] = BB.[ProductID]
    INNER JOIN [WMS_BinLocation] AS Bin ON Bin.[ID] = BB.[BinLocationID]
    LEFT JOIN [WMS_BinLocation] AS BinFrom ON BinFrom.[ID] = @BinLocationID_From
    LEFT JOIN [WMS_BinLocation] AS BinTo ON BinTo.[ID] = @BinLocationID_To
    WHERE BB.[WarehouseID] = @WarehouseID
      AND (BB.[SOHQty] <> 0 OR (@ZeroStockFlag = 1 AND BB.[LastMovement] >= @ZeroStockSinceDate))
      AND (@PrincipalID = 0 OR BB.[PrincipalID] = @PrincipalID)
      AND (@ProductID = 0 OR BB.[ProductID] = @ProductID)
      AND (@ProductGroupID = 0 OR [Product].[ProductGroupID] = @ProductGroupID)
      AND (@ReportGroupID = 0 OR EXISTS (SELECT [ID] FROM [ProdReportGroup] WHERE [ProdReportGroup].[ProductID] = BB.[ProductID] AND [ProdReportGroup].[GroupID] = @ReportGroupID))
      AND (@CustomerID = 0 OR [Product].[CustomerID] = @CustomerID)
      AND (@OnlyOwnStock = 0 OR [Product].[CustomerID] = 0)
      AND (@BinLocationID_From = 0 OR Bin.[Code] >= BinFrom.[Code])
      AND (@BinLocationID_To = 0 OR Bin.[Code] <= BinTo.[Code])
      AND (@AreaID = 0 OR Bin.[WHAreaID] = @AreaID)
      AND (@AisleFrom = 0 OR Bin.[Aisle] >= @AisleFrom)
      AND (@AisleTo = 0 OR Bin.[Aisle] <= @AisleTo)
      AND (@FinishedStock <> 1 OR [Product].[MakeItem] = 0)
      AND (@FinishedStock <> 2 OR [Product].[MakeItem] = 1)
)
GO
CREATE FUNCTION dbo.GetProductsNeededUntilDate (@WarehouseID INT, @UntilDate DATETIME)
RETURNS TABLE
AS
RETURN (
    SELECT COL.[ProductID] FROM [CustomerOrderLine] AS COL
    INNER JOIN [CustomerOrder] AS CO ON CO.[ID] = COL.[CustomerOrderID]
    WHERE CO.[WarehouseID] = @WarehouseID AND CO.[DespatchDate] <= @UntilDate AND COL.[QtyShipped] < COL.[QtyOrdered]
    UNION
    SELECT SOL.[ProductID] FROM [SalesOrderLine] AS SOL
    INNER JOIN [SalesOrder] AS SO ON SO.[ID] = SOL.[SalesOrderID]
    WHERE SO.[WarehouseID] = @WarehouseID AND SO.[DespatchDate] <= @UntilDate AND SOL.[QtyShipped] < SOL.[QtyOrdered]
)
GO
CREATE PROCEDURE dbo.ApplyStockTransaction @TransactionID INT
AS
BEGIN
    INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [GradeID], [UseByDate], [MfgDate], [BinLocationID], [SOHQty])
    SELECT T.[PrincipalID], T.[ProductID], T.[WarehouseID], ISNULL(T.[Serial_Batch], ''), T.[GradeID], T.[UseByDate], T.[MfgDate], T.[BinLocationID], 0
    FROM [WMS_StockTransaction] AS T
    WHERE T.[ID] = @TransactionID
      AND NOT EXISTS (SELECT BB.[ID] FROM [WMS_ProdWHBatchBin] AS BB
                      WHERE BB.[PrincipalID] = T.[PrincipalID] AND BB.[ProductID] = T.[ProductID] AND BB.[WarehouseID] = T.[WarehouseID]
                        AND BB.[BinLocationID] = T.[BinLocationID] AND BB.[Serial_Batch] = ISNULL(T.[Serial_Batch], '') AND BB.[GradeID] = T.[GradeID]
                        AND (BB.[UseByDate] = T.[UseByDate] OR (BB.[UseByDate] IS NULL AND T.[UseByDate] IS NULL))
                        AND (BB.[MfgDate] = T.[MfgDate] OR (BB.[MfgDate] IS NULL AND T.[MfgDate] IS NULL)))
    UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [WMS_ProdWHBatchBin].[SOHQty] + T.[Qty], [LastMovement] = T.[TransactionDate]
    FROM [WMS_ProdWHBatchBin]
    INNER JOIN [WMS_StockTransaction] AS T ON [WMS_ProdWHBatchBin].[PrincipalID] = T.[PrincipalID] AND [WMS_ProdWHBatchBin].[ProductID] = T.[ProductID]
        AND [WMS_ProdWHBatchBin].[WarehouseID] = T.[WarehouseID] AND [WMS_ProdWHBatchBin].[BinLocationID] = T.[BinLocationID]
        AND [WMS_ProdWHBatchBin].[Serial_Batch] = ISNULL(T.[Serial_Batch], '') AND [WMS_ProdWHBatchBin].[GradeID] = T.[GradeID]
        AND ([WMS_ProdWHBatchBin].[UseByDate] = T.[UseByDate] OR ([WMS_ProdWHBatchBin].[UseByDate] IS NULL AND T.[UseByDate] IS NULL))
        AND ([WMS_ProdWHBatchBin].[MfgDate] = T.[MfgDate] OR ([WMS_ProdWHBatchBin].[MfgDate] IS NULL AND T.[MfgDate] IS NULL))
    WHERE T.[ID] = @TransactionID
    INSERT INTO [WMS_ProdWHBatch] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [GradeID], [UseByDate], [MfgDate], [SOHQty])
    SELECT T.[PrincipalID], T.[ProductID], T.[WarehouseID], ISNULL(T.[Serial_Batch], ''), T.[GradeID], T.[UseByDate], T.[MfgDate], 0
    FROM [WMS_StockTransaction] AS T
    WHERE T.[ID] = @TransactionID
      AND NOT EXISTS (SELECT B.[ID] FROM [WMS_ProdWHBatch] AS B
                      WHERE B.[PrincipalID] = T.[PrincipalID] AND B.[ProductID] = T.[ProductID] AND B.[WarehouseID] = T.[WarehouseID]
                        AND B.[Serial_Batch] = ISNULL(T.[Serial_Batch], '') AND B.[GradeID] = T.[GradeID]
                        AND (B.[UseByDate] = T.[UseByDate] OR (B.[UseByDate] IS NULL AND T.[UseByDate] IS NULL))
                        AND (B.[MfgDate] = T.[MfgDate] OR (B.[MfgDate] IS NULL AND T.[MfgDate] IS NULL)))
    UPDATE [WMS_ProdWHBatch] SET [SOHQty] = [WMS_ProdWHBatch].[SOHQty] + T.[Qty]
    FROM [WMS_ProdWHBatch]
    INNER JOIN [WMS_StockTransaction] AS T ON [WMS_ProdWHBatch].[PrincipalID] = T.[PrincipalID] AND [WMS_ProdWHBatch].[ProductID] = T.[ProductID]
        AND [WMS_ProdWHBatch].[WarehouseID] = T.[WarehouseID] AND [WMS_ProdWHBatch].[Serial_Batch] = ISNULL(T.[Serial_Batch], '')
        AND [WMS_ProdWHBatch].[GradeID] = T.[GradeID]
        AND ([WMS_ProdWHBatch].[UseByDate] = T.[UseByDate] OR ([WMS_ProdWHBatch].[UseByDate] IS NULL AND T.[UseByDate] IS NULL))
        AND ([WMS_ProdWHBatch].[MfgDate] = T.[MfgDate] OR ([WMS_ProdWHBatch].[MfgDate] IS NULL AND T.[MfgDate] IS NULL))
    WHERE T.[ID] = @TransactionID
    INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty])
    SELECT T.[PrincipalID], T.[ProductID], T.[WarehouseID], 0
    FROM [WMS_StockTransaction] AS T
    WHERE T.[ID] = @TransactionID
      AND NOT EXISTS (SELECT PW.[ID] FROM [WMS_ProdWH] AS PW WHERE PW.[PrincipalID] = T.[PrincipalID] AND PW.[ProductID] = T.[ProductID] AND PW.[WarehouseID] = T.[WarehouseID])
    UPDATE [WMS_ProdWH] SET [SOHQty] = [WMS_ProdWH].[SOHQty] + T.[Qty]
    FROM [WMS_ProdWH]
    INNER JOIN [WMS_StockTransaction] AS T ON [WMS_ProdWH].[PrincipalID] = T.[PrincipalID] AND [WMS_ProdWH].[ProductID] = T.[ProductID]
        AND [WMS_ProdWH].[WarehouseID] = T.[WarehouseID]
    WHERE T.[ID] = @TransactionID
    UPDATE [WMS_StockTransaction] SET [IsProcessed] = 1 WHERE [ID] = @TransactionID
END
GO
CREATE PROCEDURE dbo.SummariseCountLines @StocktakeID INT
AS
BEGIN
    UPDATE [StocktakeLine] SET [CountQty] = (SELECT SUM(C.[CountQty]) FROM [StocktakeLineCount] AS C WHERE C.[StocktakeLineID] = [StocktakeLine].[ID])
    WHERE [StocktakeLine].[StocktakeID] = @StocktakeID
      AND EXISTS (SELECT C.[ID] FROM [StocktakeLineCount] AS C WHERE C.[StocktakeLineID] = [StocktakeLine].[ID])
END
GO
-- Picking: the batch bins of a product in a warehouse (a principal's, or any with -1) that hold stock, best
-- first by PickRating (earliest use-by, then earliest receipt), with the bin's access rating (NumField1 of
-- its access rating row), BarredFlag for inactive bins or stock held by a stocktake, the product's shelf
-- life in days and the per cent of it left on the pick date.
CREATE FUNCTION dbo.GetPickBins (@ProductID INT, @PrincipalID INT, @WarehouseID INT, @PickDate DATETIME, @SOHQty DECIMAL(18,6),
    @PackageID INT, @MinShelfLifePerc INT, @CalcShelfLifePerc INT)
RETURNS TABLE
AS
RETURN (
    SELECT BB.[ID], BB.[PrincipalID], BB.[ProductID], BB.[WarehouseID], BB.[BinLocationID], BB.[Serial_Batch], BB.[GradeID],
           BB.[UseByDate], BB.[MfgDate], BB.[LastReceiptDate], BB.[SOHQty], BB.[ReservedQty],
           ISNULL((SELECT MIN(B.[ID]) FROM [WMS_ProdWHBatch] AS B
                   WHERE B.[PrincipalID] = BB.[PrincipalID] AND B.[ProductID] = BB.[ProductID] AND B.[WarehouseID] = BB.[WarehouseID]
                     AND B.[Serial_Batch] = BB.[Serial_Batch] AND B.[GradeID] = BB.[GradeID]), 0) AS [ProdWHBatchID],
           0 AS [PackageID],
           CASE WHEN Bin.[Active] = 0 OR BB.[InStockTake] = 1 THEN 1 ELSE 0 END AS [BarredFlag],
           0 - DATEDIFF(dd, @PickDate, ISNULL(BB.[UseByDate], ISNULL(BB.[LastReceiptDate], @PickDate))) AS [PickRating],
           ISNULL(P_Access.[NumField1], 0) AS [AccessRating],
           dbo.GetProductShelfLifeDays(BB.[ProductID]) AS [ProductShelfLifeInDays],
           CASE WHEN BB.[UseByDate] IS NULL OR dbo.GetProductShelfLifeDays(BB.[ProductID]) = 0 THEN 0
                ELSE CAST(ROUND(DATEDIFF(dd, @PickDate, BB.[UseByDate]) * 100.0 / dbo.GetProductShelfLifeDays(BB.[ProductID]), 0) AS INT) END AS [ShelfLifeRemainingPerc]
    FROM [WMS_ProdWHBatchBin] AS BB
    INNER JOIN [WMS_BinLocation] AS Bin ON Bin.[ID] = BB.[BinLocationID]
    LEFT JOIN [Param] AS P_Access ON P_Access.[ID] = Bin.[AccessRatingID]
    WHERE BB.[ProductID] = @ProductID AND BB.[WarehouseID] = @WarehouseID
      AND (@PrincipalID = -1 OR BB.[PrincipalID] = @PrincipalID)
      AND BB.[SOHQty] > 0
)
GO
-- Storage charging: each day from the start to the end date, the stock of each product in each bin of a
-- warehouse (a principal's, or all with 0) at the end of that day (its batch bins' stock less the stock
-- transactions dated after it), where there was any; the receipt-date form charges a day only once the
-- receipt it came from is older than the principal's free storage days. And the receipt dates that stock
-- coming back (a reversed despatch) is put against: the batch's latest receipt, else today.
CREATE FUNCTION dbo.GetStorageChargeDetail (@WarehouseID INT, @PrincipalID INT, @StartDate DATETIME, @EndDate DATETIME)
RETURNS TABLE
AS
RETURN
    WITH ChargeDays ([ChargeDate]) AS (
        SELECT @StartDate
        UNION ALL
        SELECT DATEADD(dd, 1, [ChargeDate]) FROM ChargeDays WHERE DATEADD(dd, 1, [ChargeDate]) <= @EndDate
    )
    SELECT Stock.[PrincipalID], Stock.[ChargeDate], Stock.[ProductID], Stock.[BinLocationID], Stock.[MaxQty], 1 AS [ChargeFlag]
    FROM (
        SELECT BB.[PrincipalID], ChargeDays.[ChargeDate], BB.[ProductID], BB.[BinLocationID],
               SUM(BB.[SOHQty]) - ISNULL((SELECT SUM(T.[Qty]) FROM [WMS_StockTransaction] AS T
                                          WHERE T.[PrincipalID] = BB.[PrincipalID] AND T.[ProductID] = BB.[ProductID]
                                            AND T.[WarehouseID] = @WarehouseID AND T.[BinLocationID] = BB.[BinLocationID]
                                            AND T.[DocumentDate] >= DATEADD(dd, 1, ChargeDays.[ChargeDate])), 0) AS [MaxQty]
        FROM ChargeDays
        CROSS JOIN [WMS_ProdWHBatchBin] AS BB
        WHERE BB.[WarehouseID] = @WarehouseID AND (@PrincipalID = 0 OR BB.[PrincipalID] = @PrincipalID)
        GROUP BY BB.[PrincipalID], ChargeDays.[ChargeDate], BB.[ProductID], BB.[BinLocationID]
    ) AS Stock
    WHERE Stock.[MaxQty] > 0
GO
CREATE FUNCTION dbo.GetStorageChargeDetail_ReceiptDate (@WarehouseID INT, @PrincipalID INT, @StartDate DATETIME, @EndDate DATETIME)
RETURNS TABLE
AS
RETURN (
    SELECT Detail.[PrincipalID], Detail.[ChargeDate], Detail.[ProductID], Detail.[BinLocationID], Detail.[MaxQty],
           CASE WHEN EXISTS (SELECT R.[ID] FROM [WMS_ProdWHBatchBinReceipt] AS R
                             INNER JOIN [WMS_ProdWHBatchBin] AS BB ON BB.[ID] = R.[ProdWHBatchBinID]
                             WHERE BB.[PrincipalID] = Detail.[PrincipalID] AND BB.[ProductID] = Detail.[ProductID]
                               AND BB.[WarehouseID] = @WarehouseID AND BB.[BinLocationID] = Detail.[BinLocationID]
                               AND R.[SOHQty] > 0
                               AND DATEADD(dd, ISNULL([WMS_Principal].[FreeStorageDays], 0), R.[ReceiptDate]) <= Detail.[ChargeDate])
                  OR NOT EXISTS (SELECT R.[ID] FROM [WMS_ProdWHBatchBinReceipt] AS R
                                 INNER JOIN [WMS_ProdWHBatchBin] AS BB ON BB.[ID] = R.[ProdWHBatchBinID]
                                 WHERE BB.[PrincipalID] = Detail.[PrincipalID] AND BB.[ProductID] = Detail.[ProductID]
                                   AND BB.[WarehouseID] = @WarehouseID AND BB.[BinLocationID] = Detail.[BinLocationID])
                THEN 1 ELSE 0 END AS [ChargeFlag]
    FROM dbo.GetStorageChargeDetail(@WarehouseID, @PrincipalID, @StartDate, @EndDate) AS Detail
    LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = Detail.[PrincipalID]
)
GO
CREATE FUNCTION dbo.GetStockReceiptDates (@Qty DECIMAL(18,6), @ProductID INT, @WarehouseID INT, @SerialBatch NVARCHAR(50), @UseByDate DATETIME, @MfgDate DATETIME)
RETURNS TABLE
AS
RETURN (
    SELECT ISNULL((SELECT MAX(R.[ReceiptDate]) FROM [WMS_ProdWHBatchBinReceipt] AS R
                   INNER JOIN [WMS_ProdWHBatchBin] AS BB ON BB.[ID] = R.[ProdWHBatchBinID]
                   WHERE BB.[ProductID] = @ProductID AND BB.[WarehouseID] = @WarehouseID AND BB.[Serial_Batch] = ISNULL(@SerialBatch, '')
                     AND (BB.[UseByDate] = @UseByDate OR (BB.[UseByDate] IS NULL AND @UseByDate IS NULL))
                     AND (BB.[MfgDate] = @MfgDate OR (BB.[MfgDate] IS NULL AND @MfgDate IS NULL))), GETDATE()) AS [ReceiptDate],
           @Qty AS [Quantity]
)
GO
-- Cycle counts: the products of a warehouse (a principal's, or all with 0) holding stock and not in an
-- active count, with their cycle count category (the product's, else the product warehouse's); and a
-- product warehouse's category set from its despatches over the setup's months of analysis: the
-- principal's active category with the most MinDespatches it reaches, else the setup's default.
CREATE FUNCTION dbo.GetCycleCountProducts (@WarehouseID INT, @CountDate DATETIME, @PrincipalID INT)
RETURNS TABLE
AS
RETURN (
    SELECT PW.[ProductID], PW.[PrincipalID],
           CASE WHEN [Product].[CycleCountCategoryID] > 0 THEN [Product].[CycleCountCategoryID] ELSE PW.[CycleCountCategoryID] END AS [CycleCountCategoryID]
    FROM [WMS_ProdWH] AS PW
    INNER JOIN [Product] ON [Product].[ID] = PW.[ProductID]
    WHERE PW.[WarehouseID] = @WarehouseID AND (@PrincipalID = 0 OR PW.[PrincipalID] = @PrincipalID) AND PW.[SOHQty] > 0
      AND NOT EXISTS (SELECT L.[ID] FROM [WMS_CycleCountLine] AS L
                      INNER JOIN [WMS_CycleCountHeader] AS H ON H.[ID] = L.[CycleCountID]
                      WHERE H.[WarehouseID] = @WarehouseID AND H.[Active] = 1 AND H.[CountDate] <= @CountDate
                        AND L.[ProductID] = PW.[ProductID] AND L.[PrincipalID] = PW.[PrincipalID])
)
GO
CREATE PROCEDURE dbo.UpdateProdWHCycleCountCategoryCustOrd @ProdWHID INT
AS
BEGIN
    UPDATE [WMS_ProdWH] SET [CycleCountCategoryID] = ISNULL((
        SELECT TOP 1 C.[ID] FROM [WMS_CycleCountCategory] AS C
        WHERE C.[PrincipalID] = [WMS_ProdWH].[PrincipalID] AND C.[Active] = 1
          AND C.[MinDespatches] <= (SELECT COUNT(*) FROM [CustomerOrderLine] AS COL
                                    INNER JOIN [CustomerOrder] AS CO ON CO.[ID] = COL.[CustomerOrderID]
                                    WHERE COL.[ProductID] = [WMS_ProdWH].[ProductID] AND CO.[WarehouseID] = [WMS_ProdWH].[WarehouseID]
                                      AND COL.[QtyShipped] > 0
                                      AND CO.[DespatchDate] >= DATEADD(mm, 0 - ISNULL((SELECT TOP 1 [NumMonthsAnalysis] FROM [WMS_CycleCountSetup] ORDER BY [ID]), 12), GETDATE()))
        ORDER BY C.[MinDespatches] DESC), ISNULL((SELECT TOP 1 [DefaultCategoryID] FROM [WMS_CycleCountSetup] ORDER BY [ID]), 0))
    WHERE [ID] = @ProdWHID
END
GO
-- The records storage statuses: a record's current status (NumField1 and Code hold eRMS_RecordCurStatus) and
-- its active status (eRMS_RecordActStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '1', 'Receipted', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '2', 'Put away', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '3', 'In storage', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '4', 'Picking', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '5', 'Picked', 5)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '6', 'Signed out', 6)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '7', 'Transfer', 7)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_CURRENTSTATUS', '8', 'Movement', 8)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_ACTIVESTATUS', '1', 'Open', 1)
GO
-- A reservation's status (NumField1 holds eRMS_ReservationStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_RESSTATUS', '1', 'Active', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_RESSTATUS', '2', 'Signed out', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RMS_RESSTATUS', '3', 'Cancelled', 3)
GO
-- The stock order statuses (NumField1 and Value hold StockOrderStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'ENT', 'Entered', 1, '1')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'REC', 'Receipted', 2, '2')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'CAN', 'Cancelled', 3, '3')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'PAR', 'Part received', 4, '4')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'EXC', 'Exception', 5, '5')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'HLD', 'On hold', 6, '6')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'PPU', 'Pending pickup', 7, '7')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_STATUS', 'PCN', 'Pickup cancelled', 8, '8')
GO
-- The stock order financial statuses (Value holds eStockOrderFinStatus; NumField1 the code clsWMS_Variables reads).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_FIN_STATUS', 'ENT', 'Entered', 1, '1')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_FIN_STATUS', 'PRI', 'Priced', 2, '2')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_FIN_STATUS', 'PRO', 'Processed', 3, '3')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_ORDER_FIN_STATUS', 'CAN', 'Cancelled', 4, '4')
GO
-- The stock movement statuses (NumField1 and Value hold the code; 2 is StockMovementStatus.Transferred).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_MOVEMENT_STATUS', 'PEN', 'Pending', 1, '1')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCK_MOVEMENT_STATUS', 'TRF', 'Transferred', 2, '2')
GO
-- The package number statuses (NumField1 holds ePackageNumberStatus). Package numbers store the status row's ID,
-- and their callers read it from the row's TextField1 or Code, which hold that ID.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', 'Available', 'Available', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', 'Reserved', 'Reserved', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', 'Used', 'Used', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', 'Void', 'Void', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', 'Cancelled', 'Cancelled', 5)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', 'Deconstructed', 'Deconstructed', 6)
GO
UPDATE [Param] SET [Code] = CAST([ID] AS NVARCHAR(20)), [TextField1] = CAST([ID] AS NVARCHAR(20)) WHERE [Param] = 'PACKAGE_NUMBER_STATUS'
GO
-- Stored statements of stock orders: the lines of an order (%StockOrderID%) with their product, unit and tax
-- details, their batch details with the package number of each, and the bins pre-planned for each line.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdStockOrderProduct',
'SELECT [StockOrderLine].*, 0 AS [QtyBackOrder], ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode],
 ISNULL([Product].[TraceabilityID], 0) AS [TraceabilityID], ISNULL([Product].[ProductGroupID], 0) AS [ProductGroupID],
 ISNULL([TaxParam].[NumField1], 0) AS [TaxPercentage], ISNULL([TaxParam].[Code], '''') AS [TaxCode],
 ISNULL([ProductUOMParam].[Code], '''') AS [ProductUOMCode], ISNULL([ProductUOM].[ConversionQty], 0) AS [UOMConvQty],
 ISNULL([ProductUOM].[Weight], 0) AS [ProductWeight], ISNULL([ProductUOM].[Volume], 0) AS [ProductVolume]
 FROM [StockOrderLine]
 LEFT JOIN [Product] ON [Product].[ID] = [StockOrderLine].[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [StockOrderLine].[ProductUOMID]
 LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID]
 LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [StockOrderLine].[TaxID]
 WHERE [StockOrderLine].[StockOrderID] = %StockOrderID%', '[StockOrderLine].[ID]', 'Stock order lines')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdStockOrderBatches',
'SELECT [StockOrderBatchDetail].*, [StockOrderBatchDetail].[QtyReceived] AS [OrigQtyReceived],
 ISNULL([WMS_Package].[PackageNumberID], 0) AS [PackageNumberID], ISNULL([WMS_Package].[PalletNo], '''') AS [PalletNo],
 ISNULL([GradeParam].[Code], '''') AS [GradeCode], ISNULL([WMS_BinLocation].[Code], '''') AS [BinLocationCode]
 FROM [StockOrderBatchDetail]
 LEFT JOIN [WMS_Package] ON [WMS_Package].[ID] = [StockOrderBatchDetail].[PackageID]
 LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [StockOrderBatchDetail].[GradeID]
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StockOrderBatchDetail].[BinLocationID]
 WHERE [StockOrderBatchDetail].[StockOrderID] = %StockOrderID%', '[StockOrderBatchDetail].[ID]', 'Stock order batch details')
GO
-- A product's batch in a warehouse as its look-up box shows it (clsProductWarehouseBatch.GetDetails appends its WHERE).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('dtlProductWarehouseBatch',
'SELECT * FROM (SELECT [WMS_ProdWHBatch].[ID] AS [ProdWHBatchID], [WMS_ProdWHBatch].[Serial_Batch], [Product].[LongDescription] AS [ProductDescription],
 [WMS_ProdWHBatch].[ProductID], [WMS_ProdWHBatch].[WarehouseID], [WMS_ProdWHBatch].[PrincipalID]
 FROM [WMS_ProdWHBatch] INNER JOIN [Product] ON [Product].[ID] = [WMS_ProdWHBatch].[ProductID]) AS [ProductWarehouseBatch]', '[ProdWHBatchID]', 'Product warehouse batch')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdStockOrderPrePlanningLines',
'SELECT [StockOrderPrePlanning].[ID], [StockOrderPrePlanning].[StockOrderLineID], [StockOrderPrePlanning].[BinLocationID],
 [StockOrderPrePlanning].[Qty] AS [QtyPreBooked], [StockOrderLine].[ProductID],
 ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinLocationCode]
 FROM [StockOrderPrePlanning]
 INNER JOIN [StockOrderLine] ON [StockOrderLine].[ID] = [StockOrderPrePlanning].[StockOrderLineID]
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StockOrderPrePlanning].[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 WHERE [StockOrderLine].[StockOrderID] = %StockOrderID%', '[StockOrderPrePlanning].[ID]', 'Stock order pre-planned bins')
GO
-- The alternate batch print (STOCK_DIRECT_RECEIPT default SO_USE_ALTBATCH): an order's batch details summed
-- per line, batch, dates, grade and bin, so a batch received on several packages prints once a bin.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdStockOrderBatches_Print',
'SELECT MIN([StockOrderBatchDetail].[ID]) AS [ID], [StockOrderBatchDetail].[StockOrderLineID], [StockOrderBatchDetail].[SerialBatch],
 [StockOrderBatchDetail].[UseByDate], [StockOrderBatchDetail].[MfgDate], [StockOrderBatchDetail].[GradeID], [StockOrderBatchDetail].[BinLocationID],
 SUM([StockOrderBatchDetail].[QtyOrdered]) AS [QtyOrdered], SUM([StockOrderBatchDetail].[QtyReceived]) AS [QtyReceived],
 ISNULL([GradeParam].[Code], '''') AS [GradeCode], ISNULL([WMS_BinLocation].[Code], '''') AS [BinLocationCode]
 FROM [StockOrderBatchDetail]
 LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [StockOrderBatchDetail].[GradeID]
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StockOrderBatchDetail].[BinLocationID]
 WHERE [StockOrderBatchDetail].[StockOrderID] = %StockOrderID%
 GROUP BY [StockOrderBatchDetail].[StockOrderLineID], [StockOrderBatchDetail].[SerialBatch], [StockOrderBatchDetail].[UseByDate],
 [StockOrderBatchDetail].[MfgDate], [StockOrderBatchDetail].[GradeID], [StockOrderBatchDetail].[BinLocationID], [GradeParam].[Code], [WMS_BinLocation].[Code]', 'MIN([StockOrderBatchDetail].[ID])', 'Stock order batch details to print')
GO
-- A stocktake's lines for count entry (clsStocktakeLine.GetStocktakeLines): %StocktakeID% the stocktake, %LangID% the
-- language of the codes. Precounted lines (their count is the system quantity) show only with %ShowPreCount% 1 or once
-- the stocktake's status is %EntryCompletedStatusID% (the caller fills it with STOCKTAKE_STATUS NumField1 3, count completed). The statement ends inside its WHERE: the caller
-- may append "AND StocktakeLine.PageNo = 999" (finished stock added later). ProcessPackagedStock folds a package's
-- lines by PackageID, reading SOHQty, CountQty/OrigCountQty, LooseStockQty, WHBatchBinID and PalletNo, and clears
-- ProdCode, ProdDesc, CustomerCode/CustomerDesc (the product's owner) and UOM on a package of several products.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('grdStocktakeLines',
 'SELECT [StocktakeLine].*, [StocktakeLine].[CountQty] AS [OrigCountQty],
 ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProdCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProdDesc],
 ISNULL([Customer_ML].[DebtorNo], ISNULL([Customer].[DebtorNo], '''')) AS [CustomerCode], ISNULL([Customer_ML].[DebtorName], ISNULL([Customer].[DebtorName], '''')) AS [CustomerDesc],
 ISNULL([SOH_UOM_ML].[Code], ISNULL([SOH_UOM].[Code], '''')) AS [UOM], ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinCode],
 ISNULL([WMS_Package].[PalletNo], '''') AS [PalletNo]
 FROM [StocktakeLine]
 INNER JOIN [Stocktake] ON [Stocktake].[ID] = [StocktakeLine].[StocktakeID]
 LEFT JOIN [Product] ON [Product].[ID] = [StocktakeLine].[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [Debtor] AS [Customer] ON [Customer].[ID] = [Product].[CustomerID]
 LEFT JOIN [Debtor_ML] AS [Customer_ML] ON [Customer_ML].[DebtorID] = [Customer].[ID] AND [Customer_ML].[LanguageID] = %LangID%
 LEFT JOIN [Param] AS [SOH_UOM] ON [SOH_UOM].[ID] = [Product].[SOH_UOMID]
 LEFT JOIN [Param_ML] AS [SOH_UOM_ML] ON [SOH_UOM_ML].[ParamID] = [SOH_UOM].[ID] AND [SOH_UOM_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StocktakeLine].[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_Package] ON [WMS_Package].[ID] = [StocktakeLine].[PackageID]
 WHERE [StocktakeLine].[StocktakeID] = %StocktakeID%
 AND ([StocktakeLine].[PreCounted] = 0 OR %ShowPreCount% = 1 OR [Stocktake].[StocktakeStatusID] = %EntryCompletedStatusID%)',
 '[StocktakeLine].[PageNo], [StocktakeLine].[LineNo]', 0, GETDATE(), 0, 0, 0, 0,
 'A stocktake''s lines for count entry: %StocktakeID%, %ShowPreCount%, %EntryCompletedStatusID%, %LangID%; ends inside its WHERE.', 'Stocktake lines')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth])
VALUES ('grdStocktakeLines', 'PageNo', 'Page', '', 1, 50), ('grdStocktakeLines', 'LineNo', 'Line', '', 2, 50),
       ('grdStocktakeLines', 'BinCode', 'Bin', '', 3, 90), ('grdStocktakeLines', 'PalletNo', 'Pallet', '', 4, 100),
       ('grdStocktakeLines', 'ProdCode', 'Product', '', 5, 100), ('grdStocktakeLines', 'ProdDesc', 'Description', '', 6, 200),
       ('grdStocktakeLines', 'Serial_Batch', 'Batch', '', 7, 90), ('grdStocktakeLines', 'UOM', 'UOM', '', 8, 60),
       ('grdStocktakeLines', 'SOHQty', 'System qty', 'N2', 9, 80), ('grdStocktakeLines', 'CountQty', 'Count', 'N2', 10, 80)
GO
-- Stock forecast: a product's stock in a warehouse as its open documents will move it, one row a document
-- line in date order (LineType 1 the stock now, 2 the documents, 3 the closing stock at the horizon).
-- DocumentType 7 is the stock now (stock on hand, less stock in the reporting grades when a list is given),
-- 1 a sales order line not yet despatched (9 when its status is the sales forecast one, NumField1 9), 2 a
-- purchase order line not yet received (10 when its status is the forecast one, NumField1 5), 4 a
-- manufacturing job's quantity still to complete and 3 its components still to pick, 6 a batch card's
-- quantity still to complete and 5 its components still to use (12 and 11 for forecast batch cards, status
-- NumField1 4 or 7), 8 the closing stock. Sales and purchases count up to @UpToDate, jobs and batch cards
-- up to @UpToDateMFG; forecast documents only with @IncludeForecast 1. StockIn is positive, StockOut
-- negative; the stock-now row holds its stock in NetStockAmt alone (StockIn 0: the readers start their running
-- stock from its NetStockAmt and add each row's StockIn, WIPQty and StockOut to it); NetStockAmt runs
-- over the rows in the caller's order, NetTotalQty adds the work in progress,
-- WorstCaseStock (with @ShowWorstCase 1) counts nothing coming in after the stock now. A product with no
-- document in the horizon gives rows only with @ShowNonZero 1 and stock not zero; with @BelowMinOnly 1,
-- only a product whose running stock falls below its minimum gives rows. Jobs carry their run reference
-- with @ByRunReference 1.
CREATE FUNCTION dbo.GetProductForecast (@ProductID INT, @WarehouseID INT, @UpToDate DATETIME, @UpToDateMFG DATETIME, @LanguageID INT,
    @BelowMinOnly INT, @ShowWorstCase INT, @IncludeForecast INT, @ShowNonZero INT, @ReportingGrades NVARCHAR(4000), @ByRunReference INT)
RETURNS TABLE
AS
RETURN
    WITH Documents ([ID], [DocumentID], [DocumentType], [LineType], [OrderNo], [OrderDate], [ETADate], [CustomerID], [CustomerCode], [CustomerDesc],
                    [Reference], [StatusID], [StockIn], [StockOut], [IsPurchOrder], [RunReference], [WorkCentreDesc], [TopScheduledStartDate], [TopScheduledFinishDate]) AS (
        SELECT SOL.[ID], SO.[ID], CASE WHEN P_Status.[NumField1] = 9 THEN 9 ELSE 1 END, 2, SO.[OrderNo], SO.[OrderDate], SO.[DeliveryDate],
               SO.[CustomerID], Debtor.[DebtorNo], Debtor.[DebtorName], SO.[Reference], SO.[OperationalStatusID],
               0, 0 - (SOL.[SOHQtyOrdered] - SOL.[SOHQtyShipped]), 0, '', '', NULL, NULL
        FROM [SalesOrderLine] AS SOL
        INNER JOIN [SalesOrder] AS SO ON SO.[ID] = SOL.[SalesOrderID]
        LEFT JOIN [Param] AS P_Status ON P_Status.[ID] = SO.[OperationalStatusID]
        LEFT JOIN [Debtor] ON Debtor.[ID] = SO.[CustomerID]
        WHERE SOL.[ProductID] = @ProductID AND SOL.[WarehouseID] = @WarehouseID AND SO.[DespatchDate] IS NULL
          AND ISNULL(P_Status.[NumField1], 0) <> 8 AND (@IncludeForecast = 1 OR ISNULL(P_Status.[NumField1], 0) <> 9)
          AND SOL.[SOHQtyOrdered] > SOL.[SOHQtyShipped] AND SO.[DeliveryDate] <= @UpToDate
        UNION ALL
        SELECT POL.[ID], PO.[ID], CASE WHEN P_Status.[NumField1] = 5 THEN 10 ELSE 2 END, 2, PO.[OrderNo], PO.[OrderDate], ISNULL(POL.[ETADate], POL.[OriginalDate]),
               PO.[SupplierID], Creditor.[Code], Creditor.[Name], PO.[Reference], PO.[StatusID],
               POL.[SOHQtyOrdered] - POL.[SOHQtyReceived], 0, 1, '', '', NULL, NULL
        FROM [PurchaseOrderLine] AS POL
        INNER JOIN [PurchaseOrder] AS PO ON PO.[ID] = POL.[PurchaseOrderID]
        LEFT JOIN [Param] AS P_Status ON P_Status.[ID] = PO.[StatusID]
        LEFT JOIN [Creditor] ON Creditor.[ID] = PO.[SupplierID]
        WHERE POL.[ProductID] = @ProductID AND PO.[WarehouseID] = @WarehouseID
          AND (P_Status.[NumField1] IN (1, 4, 6) OR (@IncludeForecast = 1 AND P_Status.[NumField1] = 5))
          AND POL.[SOHQtyOrdered] > POL.[SOHQtyReceived] AND ISNULL(POL.[ETADate], POL.[OriginalDate]) <= @UpToDate
        UNION ALL
        SELECT Job.[ID], Job.[ID], 4, 2, Job.[JobNumber], Job.[JobDate], ISNULL(Job.[ScheduledFinishDate], Job.[DateRequired]),
               0, '', '', Job.[Notes], Job.[StatusID], Job.[Quantity] - Job.[CompletedQuantity], 0, 0,
               CASE WHEN @ByRunReference = 1 THEN ISNULL(Job.[RunReference], '') ELSE '' END, ISNULL(WorkCentre.[Description], ''),
               TopJob.[ScheduledStartDate], TopJob.[ScheduledFinishDate]
        FROM [MFG_Job] AS Job
        LEFT JOIN [Param] AS P_Status ON P_Status.[ID] = Job.[StatusID]
        LEFT JOIN [MFG_WorkCentre] AS WorkCentre ON WorkCentre.[ID] = Job.[WorkCentreID]
        LEFT JOIN [MFG_Job] AS TopJob ON TopJob.[ID] = Job.[TopMostJobID]
        WHERE Job.[ProductID] = @ProductID AND ISNULL(NULLIF(Job.[FGWarehouseID], 0), Job.[WarehouseID]) = @WarehouseID
          AND ISNULL(P_Status.[NumField1], 0) NOT IN (-1, 6) AND (@IncludeForecast = 1 OR ISNULL(P_Status.[NumField1], 0) <> 7)
          AND Job.[Quantity] > Job.[CompletedQuantity] AND ISNULL(Job.[ScheduledFinishDate], Job.[DateRequired]) <= @UpToDateMFG
        UNION ALL
        SELECT Part.[ID], Job.[ID], 3, 2, Job.[JobNumber], Job.[JobDate], ISNULL(Job.[ScheduledStartDate], Job.[DateRequired]),
               0, '', '', Job.[Notes], Job.[StatusID], 0,
               0 - (Part.[SOHQuantity] - ISNULL((SELECT SUM(Used.[PickedQty]) FROM [MFG_JobPartsUsed] AS Used WHERE Used.[JobID] = Job.[ID] AND Used.[ProductID] = Part.[ProductID]), 0)), 0,
               CASE WHEN @ByRunReference = 1 THEN ISNULL(Job.[RunReference], '') ELSE '' END, ISNULL(WorkCentre.[Description], ''),
               TopJob.[ScheduledStartDate], TopJob.[ScheduledFinishDate]
        FROM [MFG_JobProcess] AS Part
        INNER JOIN [MFG_Job] AS Job ON Job.[ID] = Part.[JobID]
        LEFT JOIN [Param] AS P_Status ON P_Status.[ID] = Job.[StatusID]
        LEFT JOIN [MFG_WorkCentre] AS WorkCentre ON WorkCentre.[ID] = Job.[WorkCentreID]
        LEFT JOIN [MFG_Job] AS TopJob ON TopJob.[ID] = Job.[TopMostJobID]
        WHERE Part.[ProductID] = @ProductID AND Part.[TopLevel] = 0 AND Job.[WarehouseID] = @WarehouseID
          AND ISNULL(P_Status.[NumField1], 0) NOT IN (-1, 6) AND (@IncludeForecast = 1 OR ISNULL(P_Status.[NumField1], 0) <> 7)
          AND Part.[SOHQuantity] > ISNULL((SELECT SUM(Used.[PickedQty]) FROM [MFG_JobPartsUsed] AS Used WHERE Used.[JobID] = Job.[ID] AND Used.[ProductID] = Part.[ProductID]), 0)
          AND ISNULL(Job.[ScheduledStartDate], Job.[DateRequired]) <= @UpToDateMFG
        UNION ALL
        SELECT Card.[ID], Card.[ID], CASE WHEN P_Status.[NumField1] IN (4, 7) THEN 12 ELSE 6 END, 2, Card.[BatchNumber], Card.[EnteredDate], ISNULL(Card.[ScheduledEndDate], Card.[ScheduledDate]),
               0, '', '', '', Card.[StatusID], dbo.ConvertToProductUOM(Card.[ProductID], Card.[UOMID], Card.[Quantity] - ISNULL(Card.[QtyCompleted], 0)), 0, 0, '', '', NULL, NULL
        FROM [FML_BatchCard] AS Card
        LEFT JOIN [Param] AS P_Status ON P_Status.[ID] = Card.[StatusID]
        WHERE Card.[ProductID] = @ProductID AND Card.[WarehouseID] = @WarehouseID
          AND ISNULL(P_Status.[NumField1], 0) NOT IN (-1, 2, 5) AND (@IncludeForecast = 1 OR ISNULL(P_Status.[NumField1], 0) NOT IN (4, 7))
          AND Card.[Quantity] > ISNULL(Card.[QtyCompleted], 0) AND ISNULL(Card.[ScheduledEndDate], Card.[ScheduledDate]) <= @UpToDateMFG
        UNION ALL
        SELECT Line.[ID], Card.[ID], CASE WHEN P_Status.[NumField1] IN (4, 7) THEN 11 ELSE 5 END, 2, Card.[BatchNumber], Card.[EnteredDate], Card.[ScheduledDate],
               0, '', '', '', Card.[StatusID], 0, 0 - (ISNULL(Line.[SOHStdQuantity], 0) - Line.[SOHStdQtyCompleted]), 0, '', '', NULL, NULL
        FROM [FML_BatchCardLine] AS Line
        INNER JOIN [FML_BatchCard] AS Card ON Card.[ID] = Line.[BatchCardID]
        LEFT JOIN [Param] AS P_Status ON P_Status.[ID] = Card.[StatusID]
        WHERE Line.[ProductID] = @ProductID AND Card.[WarehouseID] = @WarehouseID
          AND ISNULL(P_Status.[NumField1], 0) NOT IN (-1, 2, 5) AND (@IncludeForecast = 1 OR ISNULL(P_Status.[NumField1], 0) NOT IN (4, 7))
          AND ISNULL(Line.[SOHStdQuantity], 0) > Line.[SOHStdQtyCompleted] AND Card.[ScheduledDate] <= @UpToDateMFG
    ),
    Stock ([ProductID], [SOHQty], [WIPQty], [MinStockLevel], [MaxStockLevel], [MinOrderQty], [OrderMultiple], [LeadTime]) AS (
        SELECT PW.[ProductID],
               PW.[SOHQty] - CASE WHEN ISNULL(@ReportingGrades, '') = '' THEN 0
                                  ELSE ISNULL((SELECT SUM(BB.[SOHQty]) FROM [WMS_ProdWHBatchBin] AS BB
                                               WHERE BB.[ProductID] = PW.[ProductID] AND BB.[WarehouseID] = PW.[WarehouseID]
                                                 AND ',' + @ReportingGrades + ',' LIKE '%,' + CAST(BB.[GradeID] AS NVARCHAR(20)) + ',%'), 0) END,
               PW.[WIPQty], PW.[MinStockLevel], PW.[MaxStockLevel], PW.[MinOrderQty], PW.[OrderMultiple], PW.[LeadTime]
        FROM [WMS_ProdWH] AS PW
        WHERE PW.[ProductID] = @ProductID AND PW.[WarehouseID] = @WarehouseID
          AND (EXISTS (SELECT [ID] FROM Documents) OR (@ShowNonZero = 1 AND PW.[SOHQty] <> 0))
    ),
    Lines AS (
        SELECT 0 AS [ID], 0 AS [DocumentID], 7 AS [DocumentType], 1 AS [LineType], '' AS [OrderNo], NULL AS [OrderDate], NULL AS [ETADate],
               0 AS [CustomerID], '' AS [CustomerCode], '' AS [CustomerDesc], '' AS [Reference], 0 AS [StatusID],
               0 AS [StockIn], 0 AS [StockOut], 0 AS [IsPurchOrder], '' AS [RunReference], '' AS [WorkCentreDesc],
               NULL AS [TopScheduledStartDate], NULL AS [TopScheduledFinishDate]
        FROM Stock
        UNION ALL
        SELECT Documents.* FROM Documents CROSS JOIN Stock
        UNION ALL
        SELECT 0, 0, 8, 3, '', NULL, @UpToDate, 0, '', '', '', 0, 0, 0, 0, '', '', NULL, NULL FROM Stock
    ),
    Running AS (
        SELECT Lines.*, Stock.[ProductID], Stock.[WIPQty] AS [NetWIPQty], Stock.[MinStockLevel], Stock.[MaxStockLevel], Stock.[MinOrderQty],
               Stock.[OrderMultiple], Stock.[LeadTime],
               SUM(CASE WHEN Lines.[LineType] = 1 THEN Stock.[SOHQty] ELSE Lines.[StockIn] + Lines.[StockOut] END) OVER (ORDER BY Lines.[LineType], Lines.[ETADate], Lines.[IsPurchOrder] DESC, Lines.[RunReference],
                   Lines.[OrderDate], Lines.[OrderNo], Lines.[ID] ROWS UNBOUNDED PRECEDING) AS [NetStockAmt],
               SUM(CASE WHEN Lines.[LineType] = 1 THEN Stock.[SOHQty] WHEN @ShowWorstCase = 1 AND Lines.[LineType] = 2 THEN Lines.[StockOut] ELSE Lines.[StockIn] + Lines.[StockOut] END)
                   OVER (ORDER BY Lines.[LineType], Lines.[ETADate], Lines.[IsPurchOrder] DESC, Lines.[RunReference],
                   Lines.[OrderDate], Lines.[OrderNo], Lines.[ID] ROWS UNBOUNDED PRECEDING) AS [WorstCaseStock]
        FROM Lines CROSS JOIN Stock
    )
    SELECT Running.[ID], Running.[DocumentID], Running.[DocumentType], Running.[LineType], Running.[OrderNo], Running.[OrderDate], Running.[ETADate],
           Running.[CustomerID], Running.[CustomerCode], Running.[CustomerDesc], Running.[Reference],
           ISNULL(Param_ML.[Description], ISNULL(P_Status.[Description], '')) AS [StatusDesc],
           Running.[StockIn], Running.[StockOut], 0 AS [WIPQty], Running.[NetWIPQty], Running.[NetStockAmt],
           Running.[NetStockAmt] + Running.[NetWIPQty] AS [NetTotalQty], Running.[WorstCaseStock], Running.[ProductID],
           Running.[MinStockLevel], Running.[MaxStockLevel], Running.[MinOrderQty], Running.[OrderMultiple], Running.[LeadTime],
           Running.[IsPurchOrder], Running.[RunReference], '' AS [ChassisNumber], Running.[WorkCentreDesc],
           Running.[TopScheduledStartDate], Running.[TopScheduledFinishDate]
    FROM Running
    LEFT JOIN [Param] AS P_Status ON P_Status.[ID] = Running.[StatusID]
    LEFT JOIN [Param_ML] ON Param_ML.[ParamID] = P_Status.[ID] AND Param_ML.[LanguageID] = @LanguageID
    WHERE @BelowMinOnly = 0 OR EXISTS (SELECT [ID] FROM Running AS Low WHERE Low.[NetStockAmt] < Low.[MinStockLevel])
GO
-- Toll manufacturing: the break-up of a finished product's formula for a quantity made for the customer who
-- owns the product, one row a component line: its quantity for the runs (a mix line scaled from the
-- formula's base quantity, the quantity converted into the formula's unit; a packaging or pre-pack line
-- per finished product), whether the customer supplies it (the component is the customer's own product),
-- its cost on the date, and the line's cost to the maker (0 for what the customer supplies).
CREATE FUNCTION dbo.GetTollBreakup (@FinishedProductID INT, @EffectiveDate DATETIME, @FormulaID INT, @ProductQty DECIMAL(18,6),
    @CustomerID INT, @FormulaQty DECIMAL(18,6), @NoOfRuns INT)
RETURNS TABLE
AS
RETURN (
    SELECT Breakup.*, CASE WHEN Breakup.[CustomerSupplied] = 1 THEN 0 ELSE Breakup.[Quantity] * Breakup.[UnitCost] END AS [LineCost]
    FROM (
        SELECT Line.[ID] AS [FormulaLineID], Line.[ProductID], [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDesc],
               Line.[MixName], Line.[IsPackaging], Line.[UOMID],
               @NoOfRuns * CASE WHEN Line.[IsPackaging] = 1 OR Line.[IsPrePack] = 1 THEN Line.[Quantity] * @ProductQty
                                ELSE Line.[Quantity] * ISNULL(@FormulaQty / NULLIF(dbo.ConvertToProductUOM(@FinishedProductID, Formula.[UOMID], 1), 0) / NULLIF(Formula.[BaseQty], 0), 0) END AS [Quantity],
               CASE WHEN @CustomerID > 0 AND [Product].[CustomerID] = @CustomerID THEN 1 ELSE 0 END AS [CustomerSupplied],
               dbo.GetProductCost(Line.[ProductID], @EffectiveDate) AS [UnitCost]
        FROM [FML_FormulaLine] AS Line
        INNER JOIN [FML_Formula] AS Formula ON Formula.[ID] = Line.[FormulaID]
        INNER JOIN [Product] ON [Product].[ID] = Line.[ProductID]
        WHERE Line.[FormulaID] = @FormulaID AND Line.[MixHeading] = 0
          AND (Line.[ParentProductID] = 0 OR Line.[ParentProductID] = @FinishedProductID)
    ) AS Breakup
)
GO
-- Storage charges priced: each day (or week from the start date, its largest quantity) the stock of each product in
-- each bin (dbo.GetStorageChargeDetail, or its _ReceiptDate form for the principal's free days), charged per unit at
-- the storage pricing code's rate (ST) on that day: the newest price of the code in force that day whose Debtor
-- key line (a PRICING_TABLE row with NumField1 31) holds the principal's debtor, else one with no debtor, at the
-- quantity break holding the quantity, else its fixed value. The pallet forms charge each pallet (package held for
-- storage, entered and not yet despatched, in a bin holding the principal's stock) that day at the pallet code's rate
-- (STP), and the stock of bins holding no pallet at the ST rate.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdGenerateStorageChargeDetail_General',
'SELECT 0 AS [ID], 0 AS [StorageChargeID], Charge.[PrincipalID] AS [PrincipalID], Charge.[ChargeDate] AS [ChargeDate], Charge.[BinLocationID], ISNULL([WMS_BinLocation].[BinTypeID], 0) AS [BinTypeID],
 Charge.[ProductID], ISNULL([Product].[ProductGroupID], 0) AS [ProductGroupID], Charge.[PackageID], Charge.[PackageTypeID], 0 AS [ChargeTypeID],
 CAST(Charge.[Qty] AS DECIMAL(18,6)) AS [Qty], CAST(CASE WHEN Charge.[ChargeFlag] = 1 THEN Charge.[Qty] ELSE 0 END AS DECIMAL(18,6)) AS [ChargeQty],
 CAST(ISNULL((SELECT TOP 1 ISNULL(QB.[ValuePerUnit], ISNULL(ED.[FixedValue], 0))
  FROM [PricingHeader] AS PH INNER JOIN [PricingEffectiveDate] AS ED ON ED.[PricingHeaderID] = PH.[ID]
  LEFT JOIN [PricingQuantityBreak] AS QB ON QB.[PricingEffectiveDateID] = ED.[ID] AND Charge.[Qty] >= QB.[QtyFrom] AND Charge.[Qty] <= QB.[QtyTo]
  WHERE PH.[PricingCodeID] = Charge.[PricingCodeID] AND ED.[EffectiveDate] <= Charge.[ChargeDate] AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= Charge.[ChargeDate])
  AND (EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   OR NOT EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] <> 0))))
  ORDER BY CASE WHEN EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   THEN 0 ELSE 1 END, ED.[EffectiveDate] DESC, ED.[ID] DESC), 0) AS DECIMAL(18,6)) AS [ChargeRate],
 Charge.[ChargeFlag], 0 AS [ChargeByStorageUOMID],
 ISNULL([Debtor_ML].[DebtorNo], [Debtor].[DebtorNo]) AS [DebtorNo], ISNULL([Debtor_ML].[DebtorName], [Debtor].[DebtorName]) AS [DebtorName],
 ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc],
 ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinLocationCode], ISNULL([P_UOM_ML].[Code], [P_UOM].[Code]) AS [UOMCode]
 FROM (SELECT Detail.[PrincipalID], Detail.[ChargeDate], Detail.[BinLocationID], Detail.[ProductID], 0 AS [PackageID], 0 AS [PackageTypeID], Detail.[MaxQty] AS [Qty], Detail.[ChargeFlag], %PricingCodeID% AS [PricingCodeID]
 FROM dbo.GetStorageChargeDetail%ReceiptDate%(%WarehouseID%, %PrincipalID%, %StartDate%, %EndDate%) AS Detail) AS Charge
 LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = Charge.[PrincipalID]
 LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID]
 LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] AND [Debtor_ML].[LanguageID] = %LangID%
 LEFT JOIN [Product] ON [Product].[ID] = Charge.[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [Product].[SOH_UOMID]
 LEFT JOIN [Param_ML] AS [P_UOM_ML] ON [P_UOM_ML].[ParamID] = [P_UOM].[ID] AND [P_UOM_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = Charge.[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 ORDER BY Charge.[PrincipalID], Charge.[ChargeDate], [BinLocationCode], [ProductCode]', '', 'Storage charge lines by day')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdGenerateStorageChargeDetail_General_Weekly',
'SELECT 0 AS [ID], 0 AS [StorageChargeID], Charge.[PrincipalID] AS [PrincipalID], Charge.[ChargeDate] AS [ChargeDate], Charge.[BinLocationID], ISNULL([WMS_BinLocation].[BinTypeID], 0) AS [BinTypeID],
 Charge.[ProductID], ISNULL([Product].[ProductGroupID], 0) AS [ProductGroupID], Charge.[PackageID], Charge.[PackageTypeID], 0 AS [ChargeTypeID],
 CAST(Charge.[Qty] AS DECIMAL(18,6)) AS [Qty], CAST(CASE WHEN Charge.[ChargeFlag] = 1 THEN Charge.[Qty] ELSE 0 END AS DECIMAL(18,6)) AS [ChargeQty],
 CAST(ISNULL((SELECT TOP 1 ISNULL(QB.[ValuePerUnit], ISNULL(ED.[FixedValue], 0))
  FROM [PricingHeader] AS PH INNER JOIN [PricingEffectiveDate] AS ED ON ED.[PricingHeaderID] = PH.[ID]
  LEFT JOIN [PricingQuantityBreak] AS QB ON QB.[PricingEffectiveDateID] = ED.[ID] AND Charge.[Qty] >= QB.[QtyFrom] AND Charge.[Qty] <= QB.[QtyTo]
  WHERE PH.[PricingCodeID] = Charge.[PricingCodeID] AND ED.[EffectiveDate] <= Charge.[ChargeDate] AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= Charge.[ChargeDate])
  AND (EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   OR NOT EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] <> 0))))
  ORDER BY CASE WHEN EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   THEN 0 ELSE 1 END, ED.[EffectiveDate] DESC, ED.[ID] DESC), 0) AS DECIMAL(18,6)) AS [ChargeRate],
 Charge.[ChargeFlag], 0 AS [ChargeByStorageUOMID],
 ISNULL([Debtor_ML].[DebtorNo], [Debtor].[DebtorNo]) AS [DebtorNo], ISNULL([Debtor_ML].[DebtorName], [Debtor].[DebtorName]) AS [DebtorName],
 ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc],
 ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinLocationCode], ISNULL([P_UOM_ML].[Code], [P_UOM].[Code]) AS [UOMCode]
 FROM (SELECT Detail.[PrincipalID], DATEADD(dd, 7 * (DATEDIFF(dd, %StartDate%, Detail.[ChargeDate]) / 7), %StartDate%) AS [ChargeDate], Detail.[BinLocationID], Detail.[ProductID],
 0 AS [PackageID], 0 AS [PackageTypeID], MAX(Detail.[MaxQty]) AS [Qty], MAX(Detail.[ChargeFlag]) AS [ChargeFlag], %PricingCodeID% AS [PricingCodeID]
 FROM dbo.GetStorageChargeDetail%ReceiptDate%(%WarehouseID%, %PrincipalID%, %StartDate%, %EndDate%) AS Detail
 GROUP BY Detail.[PrincipalID], DATEADD(dd, 7 * (DATEDIFF(dd, %StartDate%, Detail.[ChargeDate]) / 7), %StartDate%), Detail.[BinLocationID], Detail.[ProductID]) AS Charge
 LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = Charge.[PrincipalID]
 LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID]
 LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] AND [Debtor_ML].[LanguageID] = %LangID%
 LEFT JOIN [Product] ON [Product].[ID] = Charge.[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [Product].[SOH_UOMID]
 LEFT JOIN [Param_ML] AS [P_UOM_ML] ON [P_UOM_ML].[ParamID] = [P_UOM].[ID] AND [P_UOM_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = Charge.[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 ORDER BY Charge.[PrincipalID], Charge.[ChargeDate], [BinLocationCode], [ProductCode]', '', 'Storage charge lines by week')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdGenerateStorageChargeDetail_Pallets',
'SELECT 0 AS [ID], 0 AS [StorageChargeID], Charge.[PrincipalID] AS [PrincipalID], Charge.[ChargeDate] AS [ChargeDate], Charge.[BinLocationID], ISNULL([WMS_BinLocation].[BinTypeID], 0) AS [BinTypeID],
 Charge.[ProductID], ISNULL([Product].[ProductGroupID], 0) AS [ProductGroupID], Charge.[PackageID], Charge.[PackageTypeID], 0 AS [ChargeTypeID],
 CAST(Charge.[Qty] AS DECIMAL(18,6)) AS [Qty], CAST(CASE WHEN Charge.[ChargeFlag] = 1 THEN Charge.[Qty] ELSE 0 END AS DECIMAL(18,6)) AS [ChargeQty],
 CAST(ISNULL((SELECT TOP 1 ISNULL(QB.[ValuePerUnit], ISNULL(ED.[FixedValue], 0))
  FROM [PricingHeader] AS PH INNER JOIN [PricingEffectiveDate] AS ED ON ED.[PricingHeaderID] = PH.[ID]
  LEFT JOIN [PricingQuantityBreak] AS QB ON QB.[PricingEffectiveDateID] = ED.[ID] AND Charge.[Qty] >= QB.[QtyFrom] AND Charge.[Qty] <= QB.[QtyTo]
  WHERE PH.[PricingCodeID] = Charge.[PricingCodeID] AND ED.[EffectiveDate] <= Charge.[ChargeDate] AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= Charge.[ChargeDate])
  AND (EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   OR NOT EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] <> 0))))
  ORDER BY CASE WHEN EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   THEN 0 ELSE 1 END, ED.[EffectiveDate] DESC, ED.[ID] DESC), 0) AS DECIMAL(18,6)) AS [ChargeRate],
 Charge.[ChargeFlag], 0 AS [ChargeByStorageUOMID],
 ISNULL([Debtor_ML].[DebtorNo], [Debtor].[DebtorNo]) AS [DebtorNo], ISNULL([Debtor_ML].[DebtorName], [Debtor].[DebtorName]) AS [DebtorName],
 ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc],
 ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinLocationCode], ISNULL([P_UOM_ML].[Code], [P_UOM].[Code]) AS [UOMCode]
 FROM (SELECT DISTINCT Pallet.[PrincipalID], Detail.[ChargeDate], Pallet.[BinLocationID], Pallet.[ProductID], Pallet.[ID] AS [PackageID], Pallet.[PackageTypeID],
 1 AS [Qty], 1 AS [ChargeFlag], %STP_PricingCodeID% AS [PricingCodeID]
 FROM dbo.GetStorageChargeDetail%ReceiptDate%(%WarehouseID%, %PrincipalID%, %StartDate%, %EndDate%) AS Detail
 INNER JOIN [WMS_Package] AS Pallet ON Pallet.[BinLocationID] = Detail.[BinLocationID] AND Pallet.[WarehouseID] = %WarehouseID% AND Pallet.[NotForStorageFlag] = 0
  AND Pallet.[DateEntered] < DATEADD(dd, 1, Detail.[ChargeDate]) AND (Pallet.[DateDespatched] IS NULL OR Pallet.[DateDespatched] >= DATEADD(dd, 1, Detail.[ChargeDate]))) AS Charge
 LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = Charge.[PrincipalID]
 LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID]
 LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] AND [Debtor_ML].[LanguageID] = %LangID%
 LEFT JOIN [Product] ON [Product].[ID] = Charge.[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [Product].[SOH_UOMID]
 LEFT JOIN [Param_ML] AS [P_UOM_ML] ON [P_UOM_ML].[ParamID] = [P_UOM].[ID] AND [P_UOM_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = Charge.[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 UNION ALL
SELECT 0 AS [ID], 0 AS [StorageChargeID], Charge.[PrincipalID] AS [PrincipalID], Charge.[ChargeDate] AS [ChargeDate], Charge.[BinLocationID], ISNULL([WMS_BinLocation].[BinTypeID], 0) AS [BinTypeID],
 Charge.[ProductID], ISNULL([Product].[ProductGroupID], 0) AS [ProductGroupID], Charge.[PackageID], Charge.[PackageTypeID], 0 AS [ChargeTypeID],
 CAST(Charge.[Qty] AS DECIMAL(18,6)) AS [Qty], CAST(CASE WHEN Charge.[ChargeFlag] = 1 THEN Charge.[Qty] ELSE 0 END AS DECIMAL(18,6)) AS [ChargeQty],
 CAST(ISNULL((SELECT TOP 1 ISNULL(QB.[ValuePerUnit], ISNULL(ED.[FixedValue], 0))
  FROM [PricingHeader] AS PH INNER JOIN [PricingEffectiveDate] AS ED ON ED.[PricingHeaderID] = PH.[ID]
  LEFT JOIN [PricingQuantityBreak] AS QB ON QB.[PricingEffectiveDateID] = ED.[ID] AND Charge.[Qty] >= QB.[QtyFrom] AND Charge.[Qty] <= QB.[QtyTo]
  WHERE PH.[PricingCodeID] = Charge.[PricingCodeID] AND ED.[EffectiveDate] <= Charge.[ChargeDate] AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= Charge.[ChargeDate])
  AND (EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   OR NOT EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] <> 0))))
  ORDER BY CASE WHEN EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   THEN 0 ELSE 1 END, ED.[EffectiveDate] DESC, ED.[ID] DESC), 0) AS DECIMAL(18,6)) AS [ChargeRate],
 Charge.[ChargeFlag], 0 AS [ChargeByStorageUOMID],
 ISNULL([Debtor_ML].[DebtorNo], [Debtor].[DebtorNo]) AS [DebtorNo], ISNULL([Debtor_ML].[DebtorName], [Debtor].[DebtorName]) AS [DebtorName],
 ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc],
 ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinLocationCode], ISNULL([P_UOM_ML].[Code], [P_UOM].[Code]) AS [UOMCode]
 FROM (SELECT Detail.[PrincipalID], Detail.[ChargeDate], Detail.[BinLocationID], Detail.[ProductID], 0 AS [PackageID], 0 AS [PackageTypeID], Detail.[MaxQty] AS [Qty], Detail.[ChargeFlag], %ST_PricingCodeID% AS [PricingCodeID]
 FROM dbo.GetStorageChargeDetail%ReceiptDate%(%WarehouseID%, %PrincipalID%, %StartDate%, %EndDate%) AS Detail
 WHERE NOT EXISTS (SELECT Pallet.[ID] FROM [WMS_Package] AS Pallet WHERE Pallet.[BinLocationID] = Detail.[BinLocationID] AND Pallet.[WarehouseID] = %WarehouseID% AND Pallet.[NotForStorageFlag] = 0
  AND Pallet.[DateEntered] < DATEADD(dd, 1, Detail.[ChargeDate]) AND (Pallet.[DateDespatched] IS NULL OR Pallet.[DateDespatched] >= DATEADD(dd, 1, Detail.[ChargeDate])))) AS Charge
 LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = Charge.[PrincipalID]
 LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID]
 LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] AND [Debtor_ML].[LanguageID] = %LangID%
 LEFT JOIN [Product] ON [Product].[ID] = Charge.[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [Product].[SOH_UOMID]
 LEFT JOIN [Param_ML] AS [P_UOM_ML] ON [P_UOM_ML].[ParamID] = [P_UOM].[ID] AND [P_UOM_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = Charge.[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 ORDER BY [PrincipalID], [ChargeDate], [BinLocationCode], [ProductCode]', '', 'Storage charge lines by pallet and day')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdGenerateStorageChargeDetail_Pallets_Weekly',
'SELECT 0 AS [ID], 0 AS [StorageChargeID], Charge.[PrincipalID] AS [PrincipalID], Charge.[ChargeDate] AS [ChargeDate], Charge.[BinLocationID], ISNULL([WMS_BinLocation].[BinTypeID], 0) AS [BinTypeID],
 Charge.[ProductID], ISNULL([Product].[ProductGroupID], 0) AS [ProductGroupID], Charge.[PackageID], Charge.[PackageTypeID], 0 AS [ChargeTypeID],
 CAST(Charge.[Qty] AS DECIMAL(18,6)) AS [Qty], CAST(CASE WHEN Charge.[ChargeFlag] = 1 THEN Charge.[Qty] ELSE 0 END AS DECIMAL(18,6)) AS [ChargeQty],
 CAST(ISNULL((SELECT TOP 1 ISNULL(QB.[ValuePerUnit], ISNULL(ED.[FixedValue], 0))
  FROM [PricingHeader] AS PH INNER JOIN [PricingEffectiveDate] AS ED ON ED.[PricingHeaderID] = PH.[ID]
  LEFT JOIN [PricingQuantityBreak] AS QB ON QB.[PricingEffectiveDateID] = ED.[ID] AND Charge.[Qty] >= QB.[QtyFrom] AND Charge.[Qty] <= QB.[QtyTo]
  WHERE PH.[PricingCodeID] = Charge.[PricingCodeID] AND ED.[EffectiveDate] <= Charge.[ChargeDate] AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= Charge.[ChargeDate])
  AND (EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   OR NOT EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] <> 0))))
  ORDER BY CASE WHEN EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   THEN 0 ELSE 1 END, ED.[EffectiveDate] DESC, ED.[ID] DESC), 0) AS DECIMAL(18,6)) AS [ChargeRate],
 Charge.[ChargeFlag], 0 AS [ChargeByStorageUOMID],
 ISNULL([Debtor_ML].[DebtorNo], [Debtor].[DebtorNo]) AS [DebtorNo], ISNULL([Debtor_ML].[DebtorName], [Debtor].[DebtorName]) AS [DebtorName],
 ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc],
 ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinLocationCode], ISNULL([P_UOM_ML].[Code], [P_UOM].[Code]) AS [UOMCode]
 FROM (SELECT Pallet.[PrincipalID], DATEADD(dd, 7 * (DATEDIFF(dd, %StartDate%, Detail.[ChargeDate]) / 7), %StartDate%) AS [ChargeDate], Pallet.[BinLocationID], Pallet.[ProductID],
 Pallet.[ID] AS [PackageID], Pallet.[PackageTypeID], 1 AS [Qty], 1 AS [ChargeFlag], %STP_PricingCodeID% AS [PricingCodeID]
 FROM dbo.GetStorageChargeDetail%ReceiptDate%(%WarehouseID%, %PrincipalID%, %StartDate%, %EndDate%) AS Detail
 INNER JOIN [WMS_Package] AS Pallet ON Pallet.[BinLocationID] = Detail.[BinLocationID] AND Pallet.[WarehouseID] = %WarehouseID% AND Pallet.[NotForStorageFlag] = 0
  AND Pallet.[DateEntered] < DATEADD(dd, 1, Detail.[ChargeDate]) AND (Pallet.[DateDespatched] IS NULL OR Pallet.[DateDespatched] >= DATEADD(dd, 1, Detail.[ChargeDate]))
 GROUP BY Pallet.[PrincipalID], DATEADD(dd, 7 * (DATEDIFF(dd, %StartDate%, Detail.[ChargeDate]) / 7), %StartDate%), Pallet.[BinLocationID], Pallet.[ProductID], Pallet.[ID], Pallet.[PackageTypeID]) AS Charge
 LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = Charge.[PrincipalID]
 LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID]
 LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] AND [Debtor_ML].[LanguageID] = %LangID%
 LEFT JOIN [Product] ON [Product].[ID] = Charge.[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [Product].[SOH_UOMID]
 LEFT JOIN [Param_ML] AS [P_UOM_ML] ON [P_UOM_ML].[ParamID] = [P_UOM].[ID] AND [P_UOM_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = Charge.[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 UNION ALL
SELECT 0 AS [ID], 0 AS [StorageChargeID], Charge.[PrincipalID] AS [PrincipalID], Charge.[ChargeDate] AS [ChargeDate], Charge.[BinLocationID], ISNULL([WMS_BinLocation].[BinTypeID], 0) AS [BinTypeID],
 Charge.[ProductID], ISNULL([Product].[ProductGroupID], 0) AS [ProductGroupID], Charge.[PackageID], Charge.[PackageTypeID], 0 AS [ChargeTypeID],
 CAST(Charge.[Qty] AS DECIMAL(18,6)) AS [Qty], CAST(CASE WHEN Charge.[ChargeFlag] = 1 THEN Charge.[Qty] ELSE 0 END AS DECIMAL(18,6)) AS [ChargeQty],
 CAST(ISNULL((SELECT TOP 1 ISNULL(QB.[ValuePerUnit], ISNULL(ED.[FixedValue], 0))
  FROM [PricingHeader] AS PH INNER JOIN [PricingEffectiveDate] AS ED ON ED.[PricingHeaderID] = PH.[ID]
  LEFT JOIN [PricingQuantityBreak] AS QB ON QB.[PricingEffectiveDateID] = ED.[ID] AND Charge.[Qty] >= QB.[QtyFrom] AND Charge.[Qty] <= QB.[QtyTo]
  WHERE PH.[PricingCodeID] = Charge.[PricingCodeID] AND ED.[EffectiveDate] <= Charge.[ChargeDate] AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= Charge.[ChargeDate])
  AND (EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   OR NOT EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] <> 0) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] <> 0))))
  ORDER BY CASE WHEN EXISTS (SELECT [ID] FROM [Param] AS PT WHERE PT.[NumField1] = 31 AND ((PT.[ID] = PH.[PricingTableTypeID_1] AND PH.[PricingTableID_1] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_2] AND PH.[PricingTableID_2] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_3] AND PH.[PricingTableID_3] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_4] AND PH.[PricingTableID_4] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_5] AND PH.[PricingTableID_5] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_6] AND PH.[PricingTableID_6] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_7] AND PH.[PricingTableID_7] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_8] AND PH.[PricingTableID_8] = %DebtorID%) OR (PT.[ID] = PH.[PricingTableTypeID_9] AND PH.[PricingTableID_9] = %DebtorID%)))
   THEN 0 ELSE 1 END, ED.[EffectiveDate] DESC, ED.[ID] DESC), 0) AS DECIMAL(18,6)) AS [ChargeRate],
 Charge.[ChargeFlag], 0 AS [ChargeByStorageUOMID],
 ISNULL([Debtor_ML].[DebtorNo], [Debtor].[DebtorNo]) AS [DebtorNo], ISNULL([Debtor_ML].[DebtorName], [Debtor].[DebtorName]) AS [DebtorName],
 ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc],
 ISNULL([WMS_BinLocation_ML].[Code], [WMS_BinLocation].[Code]) AS [BinLocationCode], ISNULL([P_UOM_ML].[Code], [P_UOM].[Code]) AS [UOMCode]
 FROM (SELECT Detail.[PrincipalID], DATEADD(dd, 7 * (DATEDIFF(dd, %StartDate%, Detail.[ChargeDate]) / 7), %StartDate%) AS [ChargeDate], Detail.[BinLocationID], Detail.[ProductID],
 0 AS [PackageID], 0 AS [PackageTypeID], MAX(Detail.[MaxQty]) AS [Qty], MAX(Detail.[ChargeFlag]) AS [ChargeFlag], %ST_PricingCodeID% AS [PricingCodeID]
 FROM dbo.GetStorageChargeDetail%ReceiptDate%(%WarehouseID%, %PrincipalID%, %StartDate%, %EndDate%) AS Detail
 WHERE NOT EXISTS (SELECT Pallet.[ID] FROM [WMS_Package] AS Pallet WHERE Pallet.[BinLocationID] = Detail.[BinLocationID] AND Pallet.[WarehouseID] = %WarehouseID% AND Pallet.[NotForStorageFlag] = 0
  AND Pallet.[DateEntered] < DATEADD(dd, 1, Detail.[ChargeDate]) AND (Pallet.[DateDespatched] IS NULL OR Pallet.[DateDespatched] >= DATEADD(dd, 1, Detail.[ChargeDate])))
 GROUP BY Detail.[PrincipalID], DATEADD(dd, 7 * (DATEDIFF(dd, %StartDate%, Detail.[ChargeDate]) / 7), %StartDate%), Detail.[BinLocationID], Detail.[ProductID]) AS Charge
 LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = Charge.[PrincipalID]
 LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID]
 LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] AND [Debtor_ML].[LanguageID] = %LangID%
 LEFT JOIN [Product] ON [Product].[ID] = Charge.[ProductID]
 LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID%
 LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [Product].[SOH_UOMID]
 LEFT JOIN [Param_ML] AS [P_UOM_ML] ON [P_UOM_ML].[ParamID] = [P_UOM].[ID] AND [P_UOM_ML].[LanguageID] = %LangID%
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = Charge.[BinLocationID]
 LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = %LangID%
 ORDER BY [PrincipalID], [ChargeDate], [BinLocationCode], [ProductCode]', '', 'Storage charge lines by pallet and week')
GO
-- Warehouse service charges and credits: a principal's charge document (numbered by SERVICE_CHARGE) and its
-- priced lines, the credits against them, which invoicing links to its invoice (InvoiceID, StatusID). Their lines'
-- rates and totals are typed as the customer and stock order lines' are, with which the warehouse invoice merges them.
CREATE TABLE [WMS_ServiceCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ServiceChargeNo] NVARCHAR(20) NULL,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ChargeDate] DATETIME NULL,
    [CustomerReference] NVARCHAR(50) NULL,
    [SubTotal] DECIMAL(18,2) NOT NULL DEFAULT 0,
    [Tax] FLOAT NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,2) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [Generated] INT NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_ServiceChargeLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ServiceChargeID] INT NOT NULL DEFAULT 0,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] FLOAT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] FLOAT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [StockSnapshotSummaryID] INT NOT NULL DEFAULT 0
)
GO
-- A principal's charging units for customer and stock orders, by warehouse and product group (0 for any).
CREATE TABLE [WMS_PrincipalDefault] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [CustOrderChargingUOM] INT NOT NULL DEFAULT 0,
    [StockOrderChargingUOM] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [DateUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 1
)
GO
-- ==== Finance (FMS, GL): tables, functions, procedures and stored statements ====
-- (issue 15 writes here)
-- Aged trial balances (clsDebtorTransaction.GetAgeings and GetAgeingsFull, clsCreditorTransaction.GetAgeings): each
-- document's amount outstanding at the end of period %Current%, in the bucket of the GL period it was first posted in
-- (%30Days% to %120Days% are the periods 1 to 4 months back); the caller appends the WHERE on the account.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title], [Notes]) VALUES ('frmDebtorATBListing', 'SELECT [DbtrAgedBalance].[DebtorID], [DbtrAgedBalance].[Balance], [DbtrAgedBalance].[Current], [DbtrAgedBalance].[30Days], [DbtrAgedBalance].[60Days], [DbtrAgedBalance].[90Days], [DbtrAgedBalance].[120Days], [Debtor].[ParentID] FROM (SELECT [Txn].[DebtorID], SUM([Txn].[TransactionAmount]) AS [Balance], SUM(CASE WHEN [Doc].[DocPeriod] > ''%30Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [Current], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%30Days%'' AND [Doc].[DocPeriod] > ''%60Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [30Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%60Days%'' AND [Doc].[DocPeriod] > ''%90Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [60Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%90Days%'' AND [Doc].[DocPeriod] > ''%120Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [90Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%120Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [120Days] FROM [FMS_DebtorTransaction] AS [Txn] INNER JOIN [FMS_GL_Calendar] AS [TxnPeriod] ON [TxnPeriod].[ID] = [Txn].[GLPeriodID] INNER JOIN (SELECT [T].[DocumentTypeID], [T].[DocumentReferenceID], MIN([P].[GLPeriod]) AS [DocPeriod] FROM [FMS_DebtorTransaction] AS [T] INNER JOIN [FMS_GL_Calendar] AS [P] ON [P].[ID] = [T].[GLPeriodID] GROUP BY [T].[DocumentTypeID], [T].[DocumentReferenceID]) AS [Doc] ON [Doc].[DocumentTypeID] = [Txn].[DocumentTypeID] AND [Doc].[DocumentReferenceID] = [Txn].[DocumentReferenceID] WHERE [TxnPeriod].[GLPeriod] <= ''%Current%'' GROUP BY [Txn].[DebtorID]) AS [DbtrAgedBalance] INNER JOIN [Debtor] ON [Debtor].[ID] = [DbtrAgedBalance].[DebtorID]', '', 'Debtor aged trial balance', 'One row per debtor.')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title], [Notes]) VALUES ('frmDebtorATBListingDetailed', 'SELECT [DbtrAgedBalance].[DebtorID], [Debtor].[DebtorNo], [Debtor].[DebtorName], [DbtrAgedBalance].[Balance], [DbtrAgedBalance].[Current], [DbtrAgedBalance].[30Days], [DbtrAgedBalance].[60Days], [DbtrAgedBalance].[90Days], [DbtrAgedBalance].[120Days], [Debtor].[ParentID] FROM (SELECT [Txn].[DebtorID], SUM([Txn].[TransactionAmount]) AS [Balance], SUM(CASE WHEN [Doc].[DocPeriod] > ''%30Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [Current], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%30Days%'' AND [Doc].[DocPeriod] > ''%60Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [30Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%60Days%'' AND [Doc].[DocPeriod] > ''%90Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [60Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%90Days%'' AND [Doc].[DocPeriod] > ''%120Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [90Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%120Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [120Days] FROM [FMS_DebtorTransaction] AS [Txn] INNER JOIN [FMS_GL_Calendar] AS [TxnPeriod] ON [TxnPeriod].[ID] = [Txn].[GLPeriodID] INNER JOIN (SELECT [T].[DocumentTypeID], [T].[DocumentReferenceID], MIN([P].[GLPeriod]) AS [DocPeriod] FROM [FMS_DebtorTransaction] AS [T] INNER JOIN [FMS_GL_Calendar] AS [P] ON [P].[ID] = [T].[GLPeriodID] GROUP BY [T].[DocumentTypeID], [T].[DocumentReferenceID]) AS [Doc] ON [Doc].[DocumentTypeID] = [Txn].[DocumentTypeID] AND [Doc].[DocumentReferenceID] = [Txn].[DocumentReferenceID] WHERE [TxnPeriod].[GLPeriod] <= ''%Current%'' GROUP BY [Txn].[DebtorID]) AS [DbtrAgedBalance] INNER JOIN [Debtor] ON [Debtor].[ID] = [DbtrAgedBalance].[DebtorID]', '', 'Debtor aged trial balance by debtor', 'One row per debtor, with its number and name.')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title], [Notes]) VALUES ('frmCreditorATBListing', 'SELECT [CreditorAgedBalance].[CreditorID], [CreditorAgedBalance].[Balance], [CreditorAgedBalance].[Current], [CreditorAgedBalance].[30Days], [CreditorAgedBalance].[60Days], [CreditorAgedBalance].[90Days], [CreditorAgedBalance].[120Days] FROM (SELECT [Txn].[CreditorID], SUM([Txn].[TransactionAmount]) AS [Balance], SUM(CASE WHEN [Doc].[DocPeriod] > ''%30Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [Current], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%30Days%'' AND [Doc].[DocPeriod] > ''%60Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [30Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%60Days%'' AND [Doc].[DocPeriod] > ''%90Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [60Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%90Days%'' AND [Doc].[DocPeriod] > ''%120Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [90Days], SUM(CASE WHEN [Doc].[DocPeriod] <= ''%120Days%'' THEN [Txn].[TransactionAmount] ELSE 0 END) AS [120Days] FROM [FMS_CreditorTransaction] AS [Txn] INNER JOIN [FMS_GL_Calendar] AS [TxnPeriod] ON [TxnPeriod].[ID] = [Txn].[GLPeriodID] INNER JOIN (SELECT [T].[DocumentTypeID], [T].[DocumentReferenceID], MIN([P].[GLPeriod]) AS [DocPeriod] FROM [FMS_CreditorTransaction] AS [T] INNER JOIN [FMS_GL_Calendar] AS [P] ON [P].[ID] = [T].[GLPeriodID] GROUP BY [T].[DocumentTypeID], [T].[DocumentReferenceID]) AS [Doc] ON [Doc].[DocumentTypeID] = [Txn].[DocumentTypeID] AND [Doc].[DocumentReferenceID] = [Txn].[DocumentReferenceID] WHERE [TxnPeriod].[GLPeriod] <= ''%Current%'' GROUP BY [Txn].[CreditorID]) AS [CreditorAgedBalance] INNER JOIN [Creditor] ON [Creditor].[ID] = [CreditorAgedBalance].[CreditorID]', '', 'Creditor aged trial balance', 'One row per creditor.')
GO
-- The journal export for the outside ledger that GL_MAPPING_TYPE NumField1 1 names (clsJournalExport.GreenTree, chosen by
-- the SALES_JOURNAL_EXPORT preference EXTERNAL_SYSTEM_TYPE): one row per journal line in that ledger's account, written
-- without a header; the columns starting with _ only check the mapping and are dropped before writing.
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'SALES_JOURNAL_EXPORT', 'Sales journal export')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [LastUpdated])
    SELECT 'CLIENT_PREFERENCES_FIELDS', 'EXTERNAL_SYSTEM_TYPE', 'Outside ledger the journals are exported to', [ID], 'GL_MAPPING_TYPE', GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'SALES_JOURNAL_EXPORT'
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title], [Notes]) VALUES ('GreenTree_Export_DebtorInvoice', 'SELECT ISNULL([Map].[Extrend_GL_Loc], '''') + ISNULL([Map].[Extrend_GL_Acct], '''') AS [Account], [JH].[JournalNo] AS [Reference], [JD].[Description], [JD].[Amount], [Map].[Extrend_GL_Acct] AS [_MappedAcct], 0 AS [_IgnoreAccountMappingCheck], [Loc].[Code] AS [_GLLocation], [Acct].[GL_AccountNo] AS [_GLAccount] FROM [FMS_JournalDetail] AS [JD] INNER JOIN [FMS_JournalHeader] AS [JH] ON [JH].[ID] = [JD].[JournalHeaderID] LEFT JOIN [FMS_GL_Location] AS [Loc] ON [Loc].[ID] = [JD].[GL_LocationID] LEFT JOIN [FMS_GL_Account] AS [Acct] ON [Acct].[ID] = [JD].[GL_AccountID] LEFT JOIN (SELECT [L].[GL_LocationID], [L].[GL_AccountID], [L].[Extrend_GL_Loc], [L].[Extrend_GL_Acct] FROM [FMS_GL_MappingLines] AS [L] INNER JOIN [FMS_GL_MappingHeader] AS [H] ON [H].[ID] = [L].[GL_MappingHeaderID] INNER JOIN [Param] AS [T] ON [T].[ID] = [H].[GLMappingTypeID] AND [T].[Param] = ''GL_MAPPING_TYPE'' AND [T].[NumField1] = 1) AS [Map] ON [Map].[GL_LocationID] = [JD].[GL_LocationID] AND [Map].[GL_AccountID] = [JD].[GL_AccountID] WHERE [JD].[JournalHeaderID] = %JournalID% ORDER BY [JD].[JournalLineNo]', '', 'Journal export for the outside ledger', 'One row per journal line, in its mapped outside account.')
GO
-- The BAS categories (NumField1 holds eBASCategories), the BAS document types (NumField1 holds eBasDocumentType) and
-- the invoice run types (NumField1 holds eInvoiceRunType); clsBASCategory and clsDebtorBAS_Variables keep their IDs
-- for the whole process.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G01', 'Total sales', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G02', 'Export sales', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G03', 'Other GST-free sales', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G04', 'Input taxed sales', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G07', 'Adjustments', 7)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G10', 'Capital purchases', 10)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G11', 'Non-capital purchases', 11)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G13', 'Purchases for input taxed sales', 13)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G14', 'Purchases without GST', 14)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G15', 'Private use purchases', 15)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G18', 'Adjustments on purchases', 18)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', 'MANUAL', 'Manual BAS', 0)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', 'DINV', 'Debtor invoice', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', 'CINV', 'Creditor invoice', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', 'DADJ', 'Debtor adjustment note', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', 'CADJ', 'Creditor adjustment note', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', 'BREX', 'Bank reconciliation extra item', 5)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', 'PP', 'Prompt payment', 6)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'CONS', 'Consignment', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'MINV', 'Manual invoice', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'MCRN', 'Manual credit note', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'ALL', 'All invoices', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'WMS', 'Warehouse invoice', 5)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'IMS', 'Inventory invoice', 6)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'SO', 'Sales order', 7)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'MQTE', 'Manual quote', 8)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'MSINV', 'Manual service invoice', 9)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'PCR', 'Purchase credit', 10)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'MSCRN', 'Manual service credit note', 11)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', 'WMSINV', 'Warehouse inventory', 12)
GO
-- The supplier invoice types (NumField1 holds e_Creditor_Invoice_Type).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_INVOICE_TYPE', 'MAN', 'Manual invoice', 0)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_INVOICE_TYPE', 'LSC', 'Local subcontractor invoice', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_INVOICE_TYPE', 'LHS', 'Linehaul subcontractor invoice', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_INVOICE_TYPE', 'CC', 'Credit card invoice', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_INVOICE_TYPE', 'SRV', 'Service invoice', 5)
GO
-- dbo.UpdateDebtorDocumentBalance (clsInvoiceUpdate.AllocateDepositsToInvoice): brings the running balances of one
-- debtor document's ledger postings up to date, in the order they were recorded: each posting closes at the sum of the
-- document's postings up to it and opens at that less its own amount.
CREATE PROCEDURE [dbo].[UpdateDebtorDocumentBalance] @DocumentTypeID INT, @DocumentReferenceID INT
AS
BEGIN
    UPDATE [FMS_DebtorTransaction]
    SET [ClosingBalanceAmount] = (SELECT SUM([Prior].[TransactionAmount]) FROM [FMS_DebtorTransaction] AS [Prior]
                                  WHERE [Prior].[DocumentTypeID] = @DocumentTypeID AND [Prior].[DocumentReferenceID] = @DocumentReferenceID
                                  AND (ISNULL([Prior].[RecordDate], '19000101') < ISNULL([FMS_DebtorTransaction].[RecordDate], '19000101')
                                       OR (ISNULL([Prior].[RecordDate], '19000101') = ISNULL([FMS_DebtorTransaction].[RecordDate], '19000101')
                                           AND [Prior].[ID] <= [FMS_DebtorTransaction].[ID])))
    WHERE [DocumentTypeID] = @DocumentTypeID AND [DocumentReferenceID] = @DocumentReferenceID
    UPDATE [FMS_DebtorTransaction]
    SET [OpeningBalanceAmount] = [ClosingBalanceAmount] - [TransactionAmount]
    WHERE [DocumentTypeID] = @DocumentTypeID AND [DocumentReferenceID] = @DocumentReferenceID
END
GO
-- dbo.GetOpeningBalance (clsGLMonthlyMovement.GetSQL_CurrentBalance): a GL account's opening balance for a GL year,
-- as the year's movements hold it, in every currency as stored; location 0 takes every location.
CREATE FUNCTION [dbo].[GetOpeningBalance] (@GLYearID INT, @GLAccountID INT, @GLLocationID INT)
RETURNS DECIMAL(18,4)
AS
BEGIN
    RETURN ISNULL((SELECT SUM([OpeningBalance]) FROM [FMS_GL_YearlyMovement]
                   WHERE [GLYearID] = @GLYearID AND [GLAccountID] = @GLAccountID
                   AND (@GLLocationID = 0 OR [GLLocationID] = @GLLocationID)), 0)
END
GO
-- dbo.GetLocalOpeningBalance (clsGLMonthlyMovement.GetSQL_LocalCurrentBalance): the same in the operating currency, each
-- currency's opening balance divided by its latest active rate on or before @RateDate (1 when it has none) and rounded to
-- cents, as the movements beside it are.
CREATE FUNCTION [dbo].[GetLocalOpeningBalance] (@GLYearID INT, @GLAccountID INT, @GLLocationID INT, @RateDate DATETIME)
RETURNS DECIMAL(18,4)
AS
BEGIN
    RETURN ISNULL((SELECT SUM(ROUND([Movement].[OpeningBalance]
                              / ISNULL((SELECT TOP 1 [Rate].[ExchangeRate] FROM [FMS_ExchangeRate] AS [Rate]
                                        WHERE [Rate].[CurrencyID] = [Movement].[CurrencyID] AND [Rate].[Active] = 1
                                        AND [Rate].[EffectiveDateTime] <= @RateDate
                                        ORDER BY [Rate].[EffectiveDateTime] DESC), 1), 2))
                   FROM [FMS_GL_YearlyMovement] AS [Movement]
                   WHERE [Movement].[GLYearID] = @GLYearID AND [Movement].[GLAccountID] = @GLAccountID
                   AND (@GLLocationID = 0 OR [Movement].[GLLocationID] = @GLLocationID)), 0)
END
GO
-- dbo.GetGLAccountBalanceAtDate (clsBankReconciliation.GetAccountBalanceAtDate): a GL account's balance at the end of a
-- day: the lines on it of every posted journal dated up to that day.
CREATE FUNCTION [dbo].[GetGLAccountBalanceAtDate] (@GLAccountID INT, @Date DATETIME)
RETURNS DECIMAL(18,4)
AS
BEGIN
    RETURN ISNULL((SELECT SUM([Line].[Amount]) FROM [FMS_JournalDetail] AS [Line]
                   INNER JOIN [FMS_JournalHeader] AS [Journal] ON [Journal].[ID] = [Line].[JournalHeaderID]
                   WHERE [Line].[GL_AccountID] = @GLAccountID AND [Journal].[PostedDate] IS NOT NULL
                   AND [Journal].[Active] = 1 AND [Journal].[JournalDate] < DATEADD(DAY, 1, @Date)), 0)
END
GO
-- dbo.GetBankAccountBalanceAtDate (clsBankReconciliation.GetAccountBalanceAtDate): a bank account's balance at the end of a
-- day: its GL account's, at its GL location when it has one.
CREATE FUNCTION [dbo].[GetBankAccountBalanceAtDate] (@BankAccountID INT, @Date DATETIME)
RETURNS DECIMAL(18,4)
AS
BEGIN
    RETURN ISNULL((SELECT SUM([Line].[Amount]) FROM [FMS_JournalDetail] AS [Line]
                   INNER JOIN [FMS_JournalHeader] AS [Journal] ON [Journal].[ID] = [Line].[JournalHeaderID]
                   INNER JOIN [FMS_BankAccount] AS [Bank] ON [Bank].[GL_AccountID] = [Line].[GL_AccountID]
                   WHERE [Bank].[ID] = @BankAccountID
                   AND ([Bank].[GL_LocationID] = 0 OR [Line].[GL_LocationID] = [Bank].[GL_LocationID])
                   AND [Journal].[PostedDate] IS NOT NULL AND [Journal].[Active] = 1
                   AND [Journal].[JournalDate] < DATEADD(DAY, 1, @Date)), 0)
END
GO
CREATE TABLE [CompanyParent] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CompanyCode] NVARCHAR(50) NULL,
    [IPAddress] NVARCHAR(255) NULL,
    [PortNumber] INT NOT NULL DEFAULT 0,
    [DatabaseName] NVARCHAR(255) NULL,
    [UserName] NVARCHAR(255) NULL,
    [Password] NVARCHAR(255) NULL
)
GO
CREATE TABLE [CompanyChild] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CompanyCode] NVARCHAR(50) NULL,
    [IPAddress] NVARCHAR(255) NULL,
    [PortNumber] INT NOT NULL DEFAULT 0,
    [DatabaseName] NVARCHAR(255) NULL,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [EmailAddress] NVARCHAR(255) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Username] NVARCHAR(255) NULL,
    [Password] NVARCHAR(255) NULL
)
GO
-- Bank accounts (clsBankAccount): each tied to a GL account and location, optionally a credit-card merchant
-- (CreditorID); names by language in [FMS_BankAccount_ML].
CREATE TABLE [FMS_BankAccount] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [BankID] INT NOT NULL DEFAULT 0,
    [BSBNo] NVARCHAR(255) NULL,
    [AccountNo] NVARCHAR(255) NULL,
    [AccountName] NVARCHAR(255) NULL,
    [ElecDepositNo] NVARCHAR(255) NULL,
    [CardTypeID] INT NOT NULL DEFAULT 0,
    [ExpDate] DATETIME NULL,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [ChequeNumber] INT NOT NULL DEFAULT 0,
    [ChequeNoLength] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- GL cost centres (names by language in [FMS_GL_CostCentre_ML]) and the maps of a child company's accounts
-- and cost centres onto the parent's.
CREATE TABLE [FMS_GL_CostCentre] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RequiresApproval] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [ParentCompanyID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [CostCentreGroupID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_GL_CostCentre_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GL_CostCentreID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [ChildAccountMapping] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChildAccountCode] NVARCHAR(255) NULL,
    [ChildAccountDesc] NVARCHAR(255) NULL,
    [CompanyChildID] INT NOT NULL DEFAULT 0,
    [ChildAccountID] INT NOT NULL DEFAULT 0,
    [AccountID] INT NOT NULL DEFAULT 0,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [ChildCostCentreMapping] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChildCostCentreCode] NVARCHAR(255) NULL,
    [ChildCostCentreDesc] NVARCHAR(255) NULL,
    [CompanyChildID] INT NOT NULL DEFAULT 0,
    [ChildCostCentreID] INT NOT NULL DEFAULT 0,
    [CostCentreID] INT NOT NULL DEFAULT 0,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
-- GL mappings to an outside ledger (clsGLMappingHeader, clsGLMappingDetail): a header and its lines, each
-- line an outside account and location for one GL account and location.
CREATE TABLE [FMS_GL_MappingHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GLMappingTypeID] INT NOT NULL DEFAULT 0,
    [TypeDescription] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL DEFAULT (GETDATE()),
    [CreatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_GL_MappingLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Extrend_GL_Acct] NVARCHAR(255) NULL,
    [Extrend_GL_Loc] NVARCHAR(255) NULL,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [GL_MappingHeaderID] INT NOT NULL DEFAULT 0,
    [GLMappingLinesNotes] NVARCHAR(MAX) NULL
)
GO
-- The GL matrix (clsGLMatrix): up to five table types and IDs pick the GL account, location and cost centre.
CREATE TABLE [GLMatrixHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GLMatrixCodeID] INT NOT NULL DEFAULT 0,
    [GLMatrixTableTypeID_1] INT NOT NULL DEFAULT 0,
    [GLMatrixTableID_1] INT NOT NULL DEFAULT 0,
    [GLMatrixTableTypeID_2] INT NOT NULL DEFAULT 0,
    [GLMatrixTableID_2] INT NOT NULL DEFAULT 0,
    [GLMatrixTableTypeID_3] INT NOT NULL DEFAULT 0,
    [GLMatrixTableID_3] INT NOT NULL DEFAULT 0,
    [GLMatrixTableTypeID_4] INT NOT NULL DEFAULT 0,
    [GLMatrixTableID_4] INT NOT NULL DEFAULT 0,
    [GLMatrixTableTypeID_5] INT NOT NULL DEFAULT 0,
    [GLMatrixTableID_5] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [GLMatrixDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GLMatrixHeaderID] INT NOT NULL DEFAULT 0,
    [AccountID] INT NOT NULL DEFAULT 0,
    [LocationID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [CostCentreID] INT NOT NULL DEFAULT 0,
    [Detail] DATETIME NULL,
    [EndDate] DATETIME NULL
)
GO
-- GL budgets and movements: the budget per year, account and location; the movement and budget per period
-- ([FMS_GL_MonthlyMovement]) and per year with its opening balance ([FMS_GL_YearlyMovement]).
CREATE TABLE [FMS_GL_Budget] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GLYearID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [FMS_GL_MonthlyMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [MTDMovementAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EOYMovementAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BudgetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Revised] INT NOT NULL DEFAULT 0,
    [RevisedAmount] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_GL_YearlyMovement] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OpeningBalance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [YTDMovementAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EOYMovementAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GLYearID] INT NOT NULL DEFAULT 0
)
GO
-- Exchange rates per currency from an effective date, actual and forecast.
CREATE TABLE [FMS_ExchangeRate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [EffectiveDateTime] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_ForecastExchangeRate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [EffectiveDateTime] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
-- Standing journals: a template journal and its lines, copied into a new journal when used.
CREATE TABLE [FMS_StandingJNLHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StandingJNLCode] NVARCHAR(255) NULL,
    [JournalTypeID] INT NOT NULL DEFAULT 0,
    [JournalDescription] NVARCHAR(255) NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUsedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_StandingJNLDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JournalHeaderID] INT NOT NULL DEFAULT 0,
    [JournalLineNo] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- The document lines that make up one GL distribution row.
CREATE TABLE [FMS_DistributionDetailLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DistributionDetailID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DocumentDetailID] INT NOT NULL DEFAULT 0
)
GO
-- How a creditor or debtor is sent its documents: mailing type, delivery method, email and file format.
CREATE TABLE [CreditorCommsDetails] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [ExportMailingTypeID] INT NOT NULL DEFAULT 0,
    [DeliveryMethodID] INT NOT NULL DEFAULT 0,
    [EmailTypeID] INT NOT NULL DEFAULT 0,
    [AttachFileFormatTypeID] INT NOT NULL DEFAULT 0,
    [TelephoneTypeID] INT NOT NULL DEFAULT 0,
    [FaxTypeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DebtorCommsDetails] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [ExportMailingTypeID] INT NOT NULL DEFAULT 0,
    [DeliveryMethodID] INT NOT NULL DEFAULT 0,
    [EmailTypeID] INT NOT NULL DEFAULT 0,
    [AttachFileFormatTypeID] INT NOT NULL DEFAULT 0
)
GO
-- Opening balances loaded for debtors and creditors, one row a document, flagged once posted to the ledger.
CREATE TABLE [FMS_DebtorInitialLoad] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [TranDate] DATETIME NULL,
    [DueDate] DATETIME NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsUpdated] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorInitialLoad] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [TranDate] DATETIME NULL,
    [DueDate] DATETIME NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IsUpdated] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0
)
GO
-- Debtor and creditor journals with their GL distribution lines.
CREATE TABLE [FMS_DebtorJournalDist] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DebtorJournalID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ForeignAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorJournal] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JournalNo] NVARCHAR(255) NULL,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [JournalUpdated] INT NOT NULL DEFAULT 0,
    [IsDistributed] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [JournalDate] DATETIME NULL,
    [DueDate] DATETIME NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0,
    [ExchangeRate] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorJournalDist] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorJournalID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ForeignAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CurrencyID] INT NOT NULL DEFAULT 0
)
GO
-- Notes kept against a debtor document about its payment.
CREATE TABLE [FMS_DebtorPaymentNote] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PaidFlag] INT NOT NULL DEFAULT 0,
    [DocumentType] INT NOT NULL DEFAULT 0,
    [DocumentRefID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
-- Debtor invoice sublines (under [FMS_InvoiceLines]), invoice runs, and the pre-invoices a run builds
-- (header, lines, sublines) before they become invoices.
CREATE TABLE [FMS_InvoiceSublines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [InvoiceLineID] INT NOT NULL DEFAULT 0,
    [LineID] INT NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [TextField4] NVARCHAR(MAX) NULL,
    [TextField5] NVARCHAR(255) NULL,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField3] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField4] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField5] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField6] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField7] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DocumentLineID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_InvoiceRun] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RunNo] NVARCHAR(255) NULL,
    [RunTypeID] INT NOT NULL DEFAULT 0,
    [RunDate] DATETIME NULL,
    [FromDate] DATETIME NULL,
    [UpToDate] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [Invoiced] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_PreInvoiceHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DateField2] DATETIME NULL,
    [InvoiceRunID] INT NOT NULL DEFAULT 0,
    [InvoiceNo] NVARCHAR(255) NULL,
    [Type_InvCred] INT NOT NULL DEFAULT 0,
    [CreditNotesInvoiceID] INT NOT NULL DEFAULT 0,
    [CustID] INT NOT NULL DEFAULT 0,
    [CustCode] NVARCHAR(255) NULL,
    [CustName] NVARCHAR(255) NULL,
    [CustContact] NVARCHAR(255) NULL,
    [CustAddrID] INT NOT NULL DEFAULT 0,
    [SenderID] INT NOT NULL DEFAULT 0,
    [SenderAddrID] INT NOT NULL DEFAULT 0,
    [SenderCode] NVARCHAR(255) NULL,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ReceiverAddrID] INT NOT NULL DEFAULT 0,
    [ReceiverCode] NVARCHAR(255) NULL,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtras] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ConsolidateInv] INT NOT NULL DEFAULT 0,
    [PrintingLayoutID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [TextField4] NVARCHAR(MAX) NULL,
    [TextField5] NVARCHAR(255) NULL,
    [TextField6] NVARCHAR(255) NULL,
    [TextField7] NVARCHAR(255) NULL,
    [TextField8] NVARCHAR(255) NULL,
    [TextField9] NVARCHAR(255) NULL,
    [TextField10] NVARCHAR(255) NULL,
    [TextField11] NVARCHAR(255) NULL,
    [TextField12] NVARCHAR(255) NULL,
    [TextField13] NVARCHAR(255) NULL,
    [TextField14] NVARCHAR(255) NULL,
    [TextField15] NVARCHAR(255) NULL,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField3] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField4] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField5] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField6] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField7] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField8] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField9] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField10] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [FlagField3] INT NOT NULL DEFAULT 0,
    [DateField1] DATETIME NULL
)
GO
CREATE TABLE [FMS_PreInvoiceLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PreInvoiceHeaderID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LineID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [TextField4] NVARCHAR(MAX) NULL,
    [TextField5] NVARCHAR(255) NULL,
    [TextField6] NVARCHAR(255) NULL,
    [TextField7] NVARCHAR(255) NULL,
    [TextField8] NVARCHAR(255) NULL,
    [TextField9] NVARCHAR(255) NULL,
    [TextField10] NVARCHAR(255) NULL,
    [TextField11] NVARCHAR(255) NULL,
    [TextField12] NVARCHAR(255) NULL,
    [TextField13] NVARCHAR(255) NULL,
    [TextField14] NVARCHAR(255) NULL,
    [TextField15] NVARCHAR(255) NULL,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField3] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField4] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField5] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField6] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField7] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField8] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField9] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField10] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [FlagField3] INT NOT NULL DEFAULT 0,
    [DateField1] DATETIME NULL,
    [DateField2] DATETIME NULL
)
GO
CREATE TABLE [FMS_PreInvoiceSubLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PreInvoiceLineID] INT NOT NULL DEFAULT 0,
    [LineID] INT NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NULL,
    [TextField2] NVARCHAR(255) NULL,
    [TextField3] NVARCHAR(255) NULL,
    [TextField4] NVARCHAR(MAX) NULL,
    [TextField5] NVARCHAR(255) NULL,
    [NumField1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField2] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField3] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField4] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField5] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField6] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NumField7] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DocumentLineID] INT NOT NULL DEFAULT 0
)
GO
-- Service credits a warehouse gives a debtor against its charges, with their lines, that invoice runs take onto pre-invoices
CREATE TABLE [WMS_ServiceCredit] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ServiceCreditNo] NVARCHAR(20) NOT NULL DEFAULT '',
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [CreditDate] DATETIME NULL,
    [CustomerReference] NVARCHAR(50) NOT NULL DEFAULT '',
    [CreditScopeID] INT NOT NULL DEFAULT 0,
    [InvoiceRefID] INT NOT NULL DEFAULT 0,
    [DocumentRefTypeID] INT NOT NULL DEFAULT 0,
    [DocumentRefID] INT NOT NULL DEFAULT 0,
    [DocumentNo] NVARCHAR(50) NOT NULL DEFAULT '',
    [CreditReasonID] INT NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,2) NOT NULL DEFAULT 0,
    [Tax] FLOAT NOT NULL DEFAULT 0,
    [Total] DECIMAL(18,2) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NOT NULL DEFAULT '',
    [StatusID] INT NOT NULL DEFAULT 0,
    [EnteredByUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [ManualTaxFlag] INT NOT NULL DEFAULT 0,
    [CalculatedTax] FLOAT NULL
)
GO
CREATE TABLE [WMS_ServiceCreditLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ChargeTypeID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] FLOAT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] FLOAT NOT NULL DEFAULT 0,
    [ServiceCreditID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [DebitLine] INT NOT NULL DEFAULT 0,
    [DocumentRefTypeID] INT NOT NULL DEFAULT 0,
    [DocumentRefID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL
)
GO
-- Replacement invoices: the invoice an invoice replaces, and why.
CREATE TABLE [FMS_ReplacementDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [OrigInvoiceID] INT NOT NULL DEFAULT 0,
    [OrigUpdated] INT NOT NULL DEFAULT 0,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [ReplacementDate] DATETIME NULL
)
GO
-- Invoice finance (floor plan) batches and their invoices.
CREATE TABLE [FMS_InvoiceFinance] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StatusID] INT NOT NULL DEFAULT 0,
    [FolioNo] NVARCHAR(255) NULL,
    [Number] NVARCHAR(255) NULL,
    [SentBy] INT NOT NULL DEFAULT 0,
    [SentDate] DATETIME NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedDate] DATETIME NULL
)
GO
CREATE TABLE [FMS_InvoiceFinanceLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [HeaderID] INT NOT NULL DEFAULT 0,
    [InvoiceHeaderID] INT NOT NULL DEFAULT 0,
    [ReleaseNo] NVARCHAR(255) NULL,
    [FloorPlanID] INT NOT NULL DEFAULT 0,
    [PaymentDate] DATETIME NULL
)
GO
-- The purchase orders a creditor invoice pays, and exports of creditor invoices to an outside ledger.
CREATE TABLE [FMS_CreditorInvoicePurchaseOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CreditorInvoiceID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_CreditorInvoiceExportHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Export_TypeID] INT NOT NULL DEFAULT 0,
    [Invoice_Type] INT NOT NULL DEFAULT 0,
    [Export_Number] NVARCHAR(255) NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL
)
GO
CREATE TABLE [FMS_CreditorInvoiceExportLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [HeaderID] INT NOT NULL DEFAULT 0,
    [CreditorInvID] INT NOT NULL DEFAULT 0
)
GO
-- Bulk creditor payments, and direct debit (EFT) registers with the creditor payments they hold.
CREATE TABLE [FMS_CreditorPayment_Bulk] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FolioNo] NVARCHAR(255) NULL,
    [PaymentNo] NVARCHAR(255) NULL,
    [PaymentDate] DATETIME NULL,
    [PaymentsDueUptoDate] DATETIME NULL,
    [CreditorGroupID] INT NOT NULL DEFAULT 0,
    [CreditorID] INT NOT NULL DEFAULT 0,
    [PaymentReference] NVARCHAR(255) NULL,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DirectDebit_EFT_AccountID] INT NOT NULL DEFAULT 0,
    [DirectDebit_Manual_AccountID] INT NOT NULL DEFAULT 0,
    [Cheque_Auto_AccountID] INT NOT NULL DEFAULT 0,
    [Cheque_Manual_AccountID] INT NOT NULL DEFAULT 0,
    [CreditCard_AccountID] INT NOT NULL DEFAULT 0,
    [Cash_AccountID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [ApprovedBy] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [ApprovedDate] DATETIME NULL,
    [InvoiceDate] DATETIME NULL
)
GO
CREATE TABLE [FMS_DirectDebitHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RegisterNo] NVARCHAR(255) NULL,
    [PaymentDate] DATETIME NULL,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [ABA_File] NVARCHAR(255) NULL,
    [ABA_Filename] NVARCHAR(255) NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [ReconciliatedFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_DirectDebitDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DirectDebitHeaderID] INT NOT NULL DEFAULT 0,
    [CreditorPaymentID] INT NOT NULL DEFAULT 0
)
GO
-- Prompt payment lines (the documents paid) and their GL distribution.
CREATE TABLE [FMS_PromptPaymentLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Reference] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PromptPaymentID] INT NOT NULL DEFAULT 0,
    [InvoiceDate] DATETIME NULL,
    [GSTAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BASCategoryID] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_PromptPaymentDist] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PromptPaymentID] INT NOT NULL DEFAULT 0,
    [GL_LocationID] INT NOT NULL DEFAULT 0,
    [GL_AccountID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- Bank reconciliation extras (fees, interest, ...) and the templates they are made from.
CREATE TABLE [FMS_ReconciliationExtra] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Description] NVARCHAR(255) NULL,
    [TranDate] DATETIME NULL,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [ReconciliatedFlag] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [DocNumber] NVARCHAR(255) NULL,
    [RefCode] NVARCHAR(255) NULL,
    [RefName] NVARCHAR(255) NULL,
    [ABN] NVARCHAR(255) NULL,
    [CompBranch] NVARCHAR(255) NULL,
    [BAS_CategoryID] INT NOT NULL DEFAULT 0,
    [BasGSTFreeAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [BankReconciliationID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FMS_ReconciliationExtraTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [GLAccountID] INT NOT NULL DEFAULT 0,
    [GLLocationID] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [DocNumber] NVARCHAR(255) NULL,
    [RefCode] NVARCHAR(255) NULL,
    [RefName] NVARCHAR(255) NULL,
    [ABN] NVARCHAR(255) NULL,
    [BAS_CategoryID] INT NOT NULL DEFAULT 0,
    [BasGSTFreeAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [TemplateCode] NVARCHAR(255) NULL,
    [TemplateDescription] NVARCHAR(255) NULL,
    [TemplateNotes] NVARCHAR(MAX) NULL
)
GO
-- BAS (tax) years and periods, with their names by language; the BAS detail each document writes, and
-- manual BAS entries.
CREATE TABLE [FMS_BAS_Year] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [StartDate] DATETIME NULL,
    [EndDate] DATETIME NULL,
    [NoOfPeriods] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdateUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [FMS_BAS_Year_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FMS_BAS_YearID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL
)
GO
CREATE TABLE [FMS_BAS_Calendar] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [YearID] INT NOT NULL DEFAULT 0,
    [BASPeriod] NVARCHAR(255) NULL,
    [PeriodStartDate] DATETIME NULL,
    [PeriodEndDate] DATETIME NULL,
    [PeriodName] NVARCHAR(255) NULL,
    [PeriodShortName] NVARCHAR(255) NULL,
    [PeriodStatusID] INT NOT NULL DEFAULT 0,
    [LastUpdateUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [FMS_BAS_Calendar_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FMS_BAS_CalendarID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [PeriodName] NVARCHAR(255) NULL,
    [PeriodShortName] NVARCHAR(255) NULL
)
GO
CREATE TABLE [FMS_BAS_Detail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BASPeriodID] INT NOT NULL DEFAULT 0,
    [BASCategoryID] INT NOT NULL DEFAULT 0,
    [GrossAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GSTAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DocTypeID] INT NOT NULL DEFAULT 0,
    [DocID] INT NOT NULL DEFAULT 0,
    [DocDate] DATETIME NULL,
    [RefCode] NVARCHAR(255) NULL,
    [RefName] NVARCHAR(255) NULL,
    [ABN] NVARCHAR(255) NULL,
    [TxnDate] DATETIME NULL
)
GO
CREATE TABLE [FMS_BAS_ManualEntry] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BASPeriodID] INT NOT NULL DEFAULT 0,
    [BASCategoryID] INT NOT NULL DEFAULT 0,
    [BASNo] NVARCHAR(255) NULL,
    [DocTypeID] INT NOT NULL DEFAULT 0,
    [DocNo] NVARCHAR(255) NULL,
    [DocDate] DATETIME NULL,
    [RefCode] NVARCHAR(255) NULL,
    [RefName] NVARCHAR(255) NULL,
    [ABNNo] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [GrossAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GSTAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GSTFreeAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CreatedByUserID] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL
)
GO
-- Withholding tax forms, one per document that withheld tax.
CREATE TABLE [FMS_WithholdingTaxForm] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WTFormNumber] NVARCHAR(255) NULL,
    [RefType] INT NOT NULL DEFAULT 0,
    [RefID] INT NOT NULL DEFAULT 0,
    [PayerTypeID] INT NOT NULL DEFAULT 0,
    [PNDTypeID] INT NOT NULL DEFAULT 0,
    [TaxID] NVARCHAR(255) NULL,
    [CompBranch] NVARCHAR(255) NULL,
    [Cancelled] INT NOT NULL DEFAULT 0,
    [Reversal] INT NOT NULL DEFAULT 0,
    [Deleted] INT NOT NULL DEFAULT 0
)
GO
-- Thai tax records per document, and manual tax entries.
CREATE TABLE [ThaiTax_Detail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [TaxCategory] INT NOT NULL DEFAULT 0,
    [TaxCodeID] INT NOT NULL DEFAULT 0,
    [GrossAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Percentage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DocTypeID] INT NOT NULL DEFAULT 0,
    [DocID] INT NOT NULL DEFAULT 0,
    [DocDate] DATETIME NULL,
    [RefID] INT NOT NULL DEFAULT 0,
    [RefCode] NVARCHAR(255) NULL,
    [RefName] NVARCHAR(255) NULL,
    [TaxIDCode] NVARCHAR(255) NULL,
    [CompBranch] NVARCHAR(255) NULL,
    [TxnDate] DATETIME NULL,
    [Claimable] INT NOT NULL DEFAULT 0,
    [Individual] INT NOT NULL DEFAULT 0,
    [Overseas] INT NOT NULL DEFAULT 0,
    [PNDType] INT NOT NULL DEFAULT 0,
    [Status] INT NOT NULL DEFAULT 0,
    [ReplDetailID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [ThaiTax_ManualEntry] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ManualTaxNo] NVARCHAR(255) NULL,
    [GLPeriodID] INT NOT NULL DEFAULT 0,
    [TaxCategory] INT NOT NULL DEFAULT 0,
    [TaxCodeID] INT NOT NULL DEFAULT 0,
    [GrossAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NetAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Percentage] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxFreeAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxFreeCodeID] INT NOT NULL DEFAULT 0,
    [DocTypeID] INT NOT NULL DEFAULT 0,
    [DocNo] NVARCHAR(255) NULL,
    [DocDate] DATETIME NULL,
    [RefCode] NVARCHAR(255) NULL,
    [RefName] NVARCHAR(255) NULL,
    [TaxIDCode] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
-- Interface tables for an outside warehouse system: purchase orders, stock transaction advices and requests.
CREATE TABLE [GM_PurchaseOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderNo] NVARCHAR(255) NULL,
    [SupplierCode] NVARCHAR(255) NULL,
    [SupplierName] NVARCHAR(255) NULL,
    [ProductCode] NVARCHAR(255) NULL,
    [ProductDescription] NVARCHAR(255) NULL,
    [QtyOrdered] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Processed] INT NOT NULL DEFAULT 0,
    [ProcessedDate] DATETIME NULL,
    [DownloadedDate] DATETIME NULL
)
GO
CREATE TABLE [GM_StockTransactionAdvice] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DownloadFlag] INT NOT NULL DEFAULT 0,
    [DownloadDate] DATETIME NULL,
    [BatchNo] NVARCHAR(255) NULL,
    [LineNumber] INT NOT NULL DEFAULT 0,
    [MessageType] NVARCHAR(255) NULL,
    [CustOrderNo] NVARCHAR(255) NULL,
    [CustOrderType] NVARCHAR(255) NULL,
    [ProductCode] NVARCHAR(255) NULL,
    [OrderDate] DATETIME NULL,
    [TransactionQty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL,
    [POrderNumber] NVARCHAR(255) NULL,
    [DeliveryDocketNo] NVARCHAR(255) NULL,
    [InvoiceNumber] NVARCHAR(255) NULL,
    [Comments] NVARCHAR(MAX) NULL,
    [CancelType] INT NOT NULL DEFAULT 0,
    [CancelSuccessFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [GM_StockTransactionRequest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchNo] NVARCHAR(255) NULL,
    [LineNumber] INT NOT NULL DEFAULT 0,
    [MessageType] NVARCHAR(255) NULL,
    [CustomerOrderNo] NVARCHAR(255) NULL,
    [CustomerOrderType] NVARCHAR(255) NULL,
    [ProductCode] NVARCHAR(255) NULL,
    [DocumentDate] DATETIME NULL,
    [TransactionQty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ShipName_Instructions1] NVARCHAR(255) NULL,
    [ShipAdd1_Instructions2] NVARCHAR(255) NULL,
    [ShipAdd2_Instructions3] NVARCHAR(255) NULL,
    [ShipAdd3_Instructions4] NVARCHAR(255) NULL,
    [Comment] NVARCHAR(MAX) NULL,
    [CancelType] INT NOT NULL DEFAULT 0,
    [COD_AmountToCollect] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NameOfPersonPaying] NVARCHAR(255) NULL,
    [DocumentType] INT NOT NULL DEFAULT 0,
    [DownloadDate] DATETIME NULL,
    [Processed] INT NOT NULL DEFAULT 0,
    [ProcessedDate] DATETIME NULL,
    [OrderID] INT NOT NULL DEFAULT 0,
    [ConsignmentID] INT NOT NULL DEFAULT 0
)
GO
-- Views the report designer (DWZ) and the forms bind to: the company's details with its addresses and bank account
-- (CompanyInformation: name, ABN, postal address and phone as one block), the same for the Thai forms, who is
-- printing (one row per user, with the time), and the sales orders with their customer.
CREATE VIEW [_ivCompanyInfo] AS
SELECT [CompanyInfo].[ID], [CompanyInfo].[Name], [CompanyInfo].[TradingName], [CompanyInfo].[ABN]
     , [CompanyInfo].[TelephoneNo], [CompanyInfo].[FaxNo], [CompanyInfo].[EmailAddress], [CompanyInfo].[WebAddress]
     , [CompanyInfo].[PostalContact], [CompanyInfo].[OperationContact], [CompanyInfo].[CompBranch]
     , [PostalAddress].[Address] AS [PostalAddress], [PostalAddress].[Suburb] AS [PostalSuburb], [PostalAddress].[Postcode] AS [PostalPostcode]
     , [OperationAddress].[Address] AS [OperationAddress], [OperationAddress].[Suburb] AS [OperationSuburb], [OperationAddress].[Postcode] AS [OperationPostcode]
     , [FMS_BankAccount].[AccountName] AS [BankAccountName], [FMS_BankAccount].[BSBNo] AS [BankBSBNo], [FMS_BankAccount].[AccountNo] AS [BankAccountNo]
     , ISNULL([CompanyInfo].[Name], '') + CHAR(13) + CHAR(10) + 'ABN ' + ISNULL([CompanyInfo].[ABN], '')
       + CHAR(13) + CHAR(10) + ISNULL([PostalAddress].[Address], '') + CHAR(13) + CHAR(10) + ISNULL([PostalAddress].[Suburb], '') + ' ' + ISNULL([PostalAddress].[Postcode], '')
       + CHAR(13) + CHAR(10) + 'Phone ' + ISNULL([CompanyInfo].[TelephoneNo], '') AS [CompanyInformation]
FROM [CompanyInfo]
LEFT JOIN [Address] AS [PostalAddress] ON [PostalAddress].[ID] = [CompanyInfo].[PostalAddressID]
LEFT JOIN [Address] AS [OperationAddress] ON [OperationAddress].[ID] = [CompanyInfo].[OperationAddressID]
LEFT JOIN [FMS_BankAccount] ON [FMS_BankAccount].[ID] = [CompanyInfo].[BankAccountID]
GO
CREATE VIEW [_ivCompanyInfo_Thai] AS
SELECT * FROM [_ivCompanyInfo]
GO
CREATE VIEW [_ivPrintInfo] AS
SELECT [User].[ID] AS [UserID], [User].[Username], [User].[Name] AS [UserFullName], [User].[Email] AS [UserEmail], GETDATE() AS [PrintDate]
FROM [User]
GO
CREATE VIEW [_ivSales] AS
SELECT [SalesOrder].*, [Debtor].[DebtorNo], [Debtor].[DebtorName]
FROM [SalesOrder]
LEFT JOIN [Debtor] ON [Debtor].[ID] = [SalesOrder].[CustomerID]
GO
-- dbo.CreatePOSBankDeposits (clsBankReconciliation.CreateDeposits): the POS takings not yet banked, gathered into bank
-- deposits, one a bank account, day, payment type and store: a store's receipts (WarehouseID set; FolioNo '' as the
-- reconciliation lists them) not reconciled and in no deposit; then the store's prompt payments of the same account,
-- day and type (paid out of the takings) join that deposit. Each new deposit takes the BANK_DEPOSIT auto number after
-- the highest one given (prefix, digits, suffix and first number as clsBankDeposit.InsertFMS_BankDeposit numbers them).
CREATE PROCEDURE [dbo].[CreatePOSBankDeposits]
AS
BEGIN
    DECLARE @Prefix NVARCHAR(50)
    DECLARE @Suffix NVARCHAR(50)
    DECLARE @Length INT
    DECLARE @StartNo INT
    DECLARE @LastNo BIGINT
    DECLARE @LastID INT
    SET @Prefix = ''
    SET @Suffix = ''
    SET @Length = 6
    SET @StartNo = 1
    SELECT @Prefix = ISNULL([TextField3], ''), @Suffix = ISNULL([TextField4], ''), @Length = [NumField1], @StartNo = [NumField2]
    FROM [Param] WHERE [Param] = 'AUTO_NUMBER' AND [Code] = 'BANK_DEPOSIT'
    SET @LastNo = ISNULL((SELECT MAX(CAST(SUBSTRING([DepositNo], LEN(@Prefix) + 1, @Length) AS BIGINT)) FROM [FMS_BankDeposit]
                          WHERE SUBSTRING([DepositNo], 1, LEN(@Prefix)) = @Prefix AND LEN([DepositNo]) = LEN(@Prefix) + @Length + LEN(@Suffix)), @StartNo - 1)
    SET @LastID = ISNULL((SELECT MAX([ID]) FROM [FMS_BankDeposit]), 0)
    INSERT INTO [FMS_BankDeposit] ([BankAccountID], [WhenCreated], [UserID], [ReceiptDate], [PaymentTypeID], [WarehouseID], [IsReconciled])
    SELECT [BankAccountID], GETDATE(), 0, CONVERT(DATE, [ReceiptDate]), [PaymentMethodID], [WarehouseID], 0
    FROM [FMS_CashReceiptsHeader]
    WHERE [BankDepositID] = 0 AND [WarehouseID] <> 0 AND [ReconciliatedFlag] = 0 AND [FolioNo] = ''
    GROUP BY [BankAccountID], CONVERT(DATE, [ReceiptDate]), [PaymentMethodID], [WarehouseID]
    UPDATE [FMS_BankDeposit]
    SET [DepositNo] = @Prefix + RIGHT('00000000000000000000' + CAST(@LastNo + (SELECT COUNT(*) FROM [FMS_BankDeposit] AS [Earlier]
                                                                               WHERE [Earlier].[ID] > @LastID AND [Earlier].[ID] <= [FMS_BankDeposit].[ID]) AS VARCHAR(20)), @Length) + @Suffix
    WHERE [ID] > @LastID
    UPDATE [FMS_CashReceiptsHeader]
    SET [BankDepositID] = (SELECT MAX([Deposit].[ID]) FROM [FMS_BankDeposit] AS [Deposit]
                           WHERE [Deposit].[ID] > @LastID AND [Deposit].[BankAccountID] = [FMS_CashReceiptsHeader].[BankAccountID]
                           AND CONVERT(DATE, [Deposit].[ReceiptDate]) = CONVERT(DATE, [FMS_CashReceiptsHeader].[ReceiptDate])
                           AND [Deposit].[PaymentTypeID] = [FMS_CashReceiptsHeader].[PaymentMethodID] AND [Deposit].[WarehouseID] = [FMS_CashReceiptsHeader].[WarehouseID])
    WHERE [BankDepositID] = 0 AND [WarehouseID] <> 0 AND [ReconciliatedFlag] = 0 AND [FolioNo] = ''
    UPDATE [FMS_PromptPayment]
    SET [DepositID] = ISNULL((SELECT MAX([Deposit].[ID]) FROM [FMS_BankDeposit] AS [Deposit]
                              WHERE [Deposit].[ID] > @LastID AND [Deposit].[BankAccountID] = [FMS_PromptPayment].[BankAccountID]
                              AND CONVERT(DATE, [Deposit].[ReceiptDate]) = CONVERT(DATE, [FMS_PromptPayment].[PaymentDate])
                              AND [Deposit].[PaymentTypeID] = [FMS_PromptPayment].[PaymentMethodID] AND [Deposit].[WarehouseID] = [FMS_PromptPayment].[WarehouseID]), 0)
    WHERE [DepositID] = 0 AND [WarehouseID] <> 0 AND [ReconciliatedFlag] = 0
END
GO
-- dbo.GetCashInvoiceSubLines (clsCashReceiptSubLine.GetInvoiceSubLines): what a receipt can pay on each document of the
-- invoices chosen (@Invoices: their IDs as 8-digit blocks, up to 1000): one row a document that the invoice's lines bill
-- (a line's NumField7 the kind of document, eWMS_DocumentType, and NumField1 its ID; TextField1 its number, DateField1
-- its date), with what receipt @FolioID already holds on it, its payment note, and what is outstanding: the lines' amount
-- less what the other receipts dated up to @CutOffDate paid and allowed on it. Its codes have no translations
-- (@LanguageID).
CREATE FUNCTION [dbo].[GetCashInvoiceSubLines] (@CutOffDate DATETIME, @Invoices NVARCHAR(MAX), @FolioID INT, @LanguageID INT)
RETURNS TABLE
AS
RETURN (
    SELECT ISNULL([Sub].[ID], 0) AS [ID], @FolioID AS [CashReceiptsHeaderID], [Doc].[DocumentRefID], [Doc].[DocumentType],
           ISNULL([Sub].[Amount], 0) AS [Amount], ISNULL([Sub].[DiscountAmount], 0) AS [DiscountAmount], [Doc].[InvoiceID],
           ISNULL([Sub].[Notes], ISNULL([Note].[Notes], '')) AS [Notes], ISNULL([Note].[Notes], '') AS [OrigNotes],
           ISNULL([Inv].[InvoiceNo], '') AS [InvoiceNo], [Inv].[DateField1] AS [InvoiceDate],
           CASE [Doc].[DocumentType] WHEN 1 THEN 'ORDER' WHEN 2 THEN 'RECEIPT' WHEN 3 THEN 'CHARGE' WHEN 4 THEN 'CREDIT' ELSE '' END AS [DocTypeCode],
           ISNULL([Doc].[DocReference], '') AS [DocReference], [Doc].[DocumentDate], [Doc].[Amount] AS [DocumentAmount],
           [Doc].[Amount] - ISNULL((SELECT SUM([Paid].[Amount] + [Paid].[DiscountAmount]) FROM [FMS_CashReceiptSubLine] AS [Paid]
                                    INNER JOIN [FMS_CashReceiptsHeader] AS [Receipt] ON [Receipt].[ID] = [Paid].[CashReceiptsHeaderID]
                                    WHERE [Paid].[InvoiceID] = [Doc].[InvoiceID] AND [Paid].[DocumentType] = [Doc].[DocumentType]
                                    AND [Paid].[DocumentRefID] = [Doc].[DocumentRefID] AND [Paid].[CashReceiptsHeaderID] <> @FolioID
                                    AND [Receipt].[ReceiptDate] <= @CutOffDate), 0) AS [Outstanding]
    FROM (SELECT [Line].[InvoiceHeaderID] AS [InvoiceID], CAST([Line].[NumField7] AS INT) AS [DocumentType], CAST([Line].[NumField1] AS INT) AS [DocumentRefID],
                 MAX([Line].[TextField1]) AS [DocReference], MIN([Line].[DateField1]) AS [DocumentDate], SUM([Line].[Amount]) AS [Amount]
          FROM [FMS_InvoiceLines] AS [Line]
          INNER JOIN (SELECT CAST(SUBSTRING(@Invoices, ([D1].[N] + 10 * [D2].[N] + 100 * [D3].[N]) * 8 + 1, 8) AS INT) AS [InvoiceID]
                      FROM (SELECT 0 AS [N] UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5 UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9) AS [D1]
                      CROSS JOIN (SELECT 0 AS [N] UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5 UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9) AS [D2]
                      CROSS JOIN (SELECT 0 AS [N] UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5 UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9) AS [D3]
                      WHERE ([D1].[N] + 10 * [D2].[N] + 100 * [D3].[N]) * 8 < LEN(@Invoices)) AS [Chosen] ON [Chosen].[InvoiceID] = [Line].[InvoiceHeaderID]
          GROUP BY [Line].[InvoiceHeaderID], CAST([Line].[NumField7] AS INT), CAST([Line].[NumField1] AS INT)) AS [Doc]
    INNER JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Doc].[InvoiceID]
    LEFT JOIN [FMS_CashReceiptSubLine] AS [Sub] ON [Sub].[CashReceiptsHeaderID] = @FolioID AND [Sub].[InvoiceID] = [Doc].[InvoiceID]
                                               AND [Sub].[DocumentType] = [Doc].[DocumentType] AND [Sub].[DocumentRefID] = [Doc].[DocumentRefID]
    LEFT JOIN [FMS_DebtorPaymentNote] AS [Note] ON [Note].[DocumentType] = [Doc].[DocumentType] AND [Note].[DocumentRefID] = [Doc].[DocumentRefID]
)
GO
-- The stored statements of receipts, payments and the debtor statement (clsCashReceiptSubLine.PopulateCashReceiptSubLines,
-- clsCashReceiptsLines.GetCashReceiptLinesDetails, clsCreditorPaymentsLines.GetCreditorPaymentsLinesDetails,
-- clsDebtorAccountPrint): a document's kind is its DOCUMENT_REF_TYPE row's NumField1 (eDocumentReferenceType).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('grdCashReceiptAllocation',
 'SELECT [Sub].[ID], [Sub].[CashReceiptsHeaderID], [Sub].[DocumentRefID], [Sub].[DocumentType], [Sub].[Amount], [Sub].[DiscountAmount], [Sub].[InvoiceID], ISNULL([Sub].[Notes], '''') AS [Notes], ISNULL([Inv].[InvoiceNo], '''') AS [InvoiceNo], [Inv].[DateField1] AS [InvoiceDate], CASE [Sub].[DocumentType] WHEN 1 THEN ''ORDER'' WHEN 2 THEN ''RECEIPT'' WHEN 3 THEN ''CHARGE'' WHEN 4 THEN ''CREDIT'' ELSE '''' END AS [DocTypeCode], ISNULL([Doc].[DocReference], '''') AS [DocReference], [Doc].[DocumentDate] FROM [FMS_CashReceiptSubLine] AS [Sub] LEFT JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Sub].[InvoiceID] LEFT JOIN (SELECT [Line].[InvoiceHeaderID], CAST([Line].[NumField7] AS INT) AS [DocumentType], CAST([Line].[NumField1] AS INT) AS [DocumentRefID], MAX([Line].[TextField1]) AS [DocReference], MIN([Line].[DateField1]) AS [DocumentDate] FROM [FMS_InvoiceLines] AS [Line] WHERE [Line].[InvoiceHeaderID] IN (SELECT [InvoiceID] FROM [FMS_CashReceiptSubLine] WHERE [CashReceiptsHeaderID] = %CashReceiptID%) GROUP BY [Line].[InvoiceHeaderID], CAST([Line].[NumField7] AS INT), CAST([Line].[NumField1] AS INT)) AS [Doc] ON [Doc].[InvoiceHeaderID] = [Sub].[InvoiceID] AND [Doc].[DocumentType] = [Sub].[DocumentType] AND [Doc].[DocumentRefID] = [Sub].[DocumentRefID] WHERE [Sub].[CashReceiptsHeaderID] = %CashReceiptID% AND (%InvoiceID% = 0 OR [Sub].[InvoiceID] = %InvoiceID%)',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A receipt''s allocations to the documents its invoices bill: %CashReceiptID% the receipt, %InvoiceID% one invoice (0 every one).', 'Receipt allocations'),
('grdCashReceiptLines',
 'SELECT * FROM (SELECT [Line].[ID], [Line].[CashReceiptsHeaderID], [Line].[DocRefTypeID], [Line].[DocRefID], [Line].[AmountPaid], [Line].[DiscountAllowed], [Line].[WithholdingTaxAmount], [Line].[Adjustments], ISNULL([Debtor].[DebtorNo], '''') AS [Debtor], ISNULL([DocType_ML].[Description], ISNULL([DocType].[Description], '''')) AS [DocType], ISNULL(CASE WHEN [Inv].[ID] IS NOT NULL THEN [Inv].[InvoiceNo] WHEN [Journal].[ID] IS NOT NULL THEN [Journal].[JournalNo] WHEN [Initial].[ID] IS NOT NULL THEN [Initial].[Reference] WHEN [Receipt].[ID] IS NOT NULL THEN [Receipt].[ReceiptNo] END, '''') AS [DocumentNo], CASE WHEN [Inv].[ID] IS NOT NULL THEN [Inv].[TextField13] WHEN [Initial].[ID] IS NOT NULL THEN [Initial].[Description] WHEN [Receipt].[ID] IS NOT NULL THEN [Receipt].[PaymentReference] END AS [Reference], CASE WHEN [Inv].[ID] IS NOT NULL THEN [Inv].[DateField1] WHEN [Journal].[ID] IS NOT NULL THEN [Journal].[JournalDate] WHEN [Initial].[ID] IS NOT NULL THEN [Initial].[TranDate] WHEN [Receipt].[ID] IS NOT NULL THEN [Receipt].[ReceiptDate] END AS [DocumentDate], ISNULL([Inv].[ConsolidateInv], 0) AS [ConsolidateInv], CASE WHEN [InvRecType].[ID] IS NULL THEN 0 ELSE 1 END AS [ServiceInv], CASE WHEN [Inv].[ID] IS NOT NULL AND [Inv].[ExchangeRate] <> 0 THEN [Inv].[ExchangeRate] WHEN [Journal].[ID] IS NOT NULL AND [Journal].[ExchangeRate] <> 0 THEN [Journal].[ExchangeRate] WHEN [Receipt].[ID] IS NOT NULL AND [Receipt].[ExchangeRate] <> 0 THEN [Receipt].[ExchangeRate] ELSE 1 END AS [ExchangeRate] FROM [FMS_CashReceiptsLines] AS [Line] LEFT JOIN [Param] AS [DocType] ON [DocType].[ID] = [Line].[DocRefTypeID] LEFT JOIN [Param_ML] AS [DocType_ML] ON [DocType_ML].[ParamID] = [DocType].[ID] AND [DocType_ML].[LanguageID] = %LangID% LEFT JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Line].[DocRefID] AND [DocType].[NumField1] IN (1, 4) LEFT JOIN [Param] AS [InvRecType] ON [InvRecType].[ID] = [Inv].[Type_InvCred] AND [InvRecType].[NumField1] = 4 LEFT JOIN [FMS_DebtorJournal] AS [Journal] ON [Journal].[ID] = [Line].[DocRefID] AND [DocType].[NumField1] = 12 LEFT JOIN [FMS_DebtorInitialLoad] AS [Initial] ON [Initial].[ID] = [Line].[DocRefID] AND [DocType].[NumField1] = 13 LEFT JOIN [FMS_CashReceiptsHeader] AS [Receipt] ON [Receipt].[ID] = [Line].[DocRefID] AND [DocType].[NumField1] IN (5, 6, 20) LEFT JOIN [FMS_CashReceiptsHeader] AS [Header] ON [Header].[ID] = [Line].[CashReceiptsHeaderID] LEFT JOIN [Debtor] ON [Debtor].[ID] = COALESCE([Inv].[CustID], [Journal].[DebtorID], [Initial].[DebtorID], [Receipt].[CustomerID], [Header].[CustomerID])) AS [CashReceiptLines] %WHERE_Condition%',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A receipt''s lines with the debtor and document each pays: %WHERE_Condition% the receipt, %LangID% the language.', 'Receipt lines'),
('grdCreditorPaymentLines',
 'SELECT * FROM (SELECT [Line].[ID], [Line].[CreditorPaymentsHeaderID], [Line].[DocRefTypeID], [Line].[DocRefID], [Line].[AmountPaid], [Line].[WithholdingTaxAmount], [Line].[Adjustments], ISNULL([Line].[PaymentReference], '''') AS [PaymentReference], [First].[OriginalAmount], [First].[OriginalDate], [First].[DueDate], ISNULL(CASE WHEN [Inv].[ID] IS NOT NULL THEN [Inv].[InvoiceRef] WHEN [Journal].[ID] IS NOT NULL THEN [Journal].[JournalNo] WHEN [Initial].[ID] IS NOT NULL THEN [Initial].[Reference] END, '''') AS [Reference], CASE WHEN [Inv].[ID] IS NOT NULL AND [Inv].[ExchangeRate] <> 0 THEN [Inv].[ExchangeRate] WHEN [Journal].[ID] IS NOT NULL AND [Journal].[ExchangeRate] <> 0 THEN [Journal].[ExchangeRate] ELSE 1 END AS [ExchangeRate] FROM [FMS_CreditorPaymentsLines] AS [Line] LEFT JOIN [Param] AS [DocType] ON [DocType].[ID] = [Line].[DocRefTypeID] LEFT JOIN [FMS_CreditorInvoice] AS [Inv] ON [Inv].[ID] = [Line].[DocRefID] AND [DocType].[NumField1] IN (8, 10) LEFT JOIN [FMS_CreditorJournal] AS [Journal] ON [Journal].[ID] = [Line].[DocRefID] AND [DocType].[NumField1] = 11 LEFT JOIN [FMS_CreditorInitialLoad] AS [Initial] ON [Initial].[ID] = [Line].[DocRefID] AND [DocType].[NumField1] = 14 LEFT JOIN [FMS_CreditorTransaction] AS [First] ON [First].[ID] = (SELECT MIN([T].[ID]) FROM [FMS_CreditorTransaction] AS [T] WHERE [T].[DocumentTypeID] = [Line].[DocRefTypeID] AND [T].[DocumentReferenceID] = [Line].[DocRefID])) AS [CreditorPaymentLines] %WHERE_Condition%',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A payment''s lines with the document each pays, its first posting''s amount and dates: %WHERE_Condition% the payment.', 'Payment lines'),
('grdDebtorAcctTxn',
 'SELECT * FROM (SELECT [Lines].*, CASE WHEN [Lines].[PaymentReferenceID] = 0 OR [Lines].[PaymentReferenceID] = [Lines].[DocumentReferenceID] THEN [Lines].[Reference] END AS [OtherReference] FROM (SELECT [Txn].[ID], [Txn].[DebtorID], [Txn].[DocumentTypeID], [Txn].[DocumentReferenceID], [Txn].[PaymentTypeID], [Txn].[PaymentReferenceID], [Txn].[HideOnStatement], [Txn].[RecordDate] AS [RecDate], ISNULL([Txn].[TransactionDate], [Txn].[RecordDate]) AS [TxnDate], [Txn].[TransactionAmount] AS [TxnAmount], [TxnPeriod].[GLPeriod], ISNULL([TxnType_ML].[Description], ISNULL([TxnType].[Description], '''')) AS [TransType], ISNULL([DocType].[Code], '''') AS [DocType], ISNULL(CASE WHEN [Inv].[ID] IS NOT NULL THEN [Inv].[InvoiceNo] WHEN [Journal].[ID] IS NOT NULL THEN [Journal].[JournalNo] WHEN [Initial].[ID] IS NOT NULL THEN [Initial].[Reference] WHEN [Receipt].[ID] IS NOT NULL THEN [Receipt].[ReceiptNo] END, '''') AS [Reference], CASE WHEN [PayReceipt].[ID] IS NOT NULL THEN [PayReceipt].[ReceiptNo] WHEN [PayJournal].[ID] IS NOT NULL THEN [PayJournal].[JournalNo] WHEN [PayCredit].[ID] IS NOT NULL THEN [PayCredit].[InvoiceNo] END AS [PymtReference], (SELECT SUM([DocTxn].[TransactionAmount]) FROM [FMS_DebtorTransaction] AS [DocTxn] INNER JOIN [FMS_GL_Calendar] AS [DocPeriod] ON [DocPeriod].[ID] = [DocTxn].[GLPeriodID] WHERE [DocTxn].[DocumentTypeID] = [Txn].[DocumentTypeID] AND [DocTxn].[DocumentReferenceID] = [Txn].[DocumentReferenceID] AND [DocPeriod].[GLPeriod] <= %PERIOD%) AS [OS_BALANCE] FROM [FMS_DebtorTransaction] AS [Txn] INNER JOIN [FMS_GL_Calendar] AS [TxnPeriod] ON [TxnPeriod].[ID] = [Txn].[GLPeriodID] INNER JOIN [Debtor] ON [Debtor].[ID] = [Txn].[DebtorID] LEFT JOIN [Param] AS [TxnType] ON [TxnType].[ID] = [Txn].[TransactionTypeID] LEFT JOIN [Param_ML] AS [TxnType_ML] ON [TxnType_ML].[ParamID] = [TxnType].[ID] AND [TxnType_ML].[LanguageID] = %LangID% LEFT JOIN [Param] AS [DocType] ON [DocType].[ID] = [Txn].[DocumentTypeID] LEFT JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] IN (1, 4) LEFT JOIN [FMS_DebtorJournal] AS [Journal] ON [Journal].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] = 12 LEFT JOIN [FMS_DebtorInitialLoad] AS [Initial] ON [Initial].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] = 13 LEFT JOIN [FMS_CashReceiptsHeader] AS [Receipt] ON [Receipt].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] IN (3, 5, 6, 20) LEFT JOIN [Param] AS [PayType] ON [PayType].[ID] = [Txn].[PaymentTypeID] LEFT JOIN [FMS_CashReceiptsHeader] AS [PayReceipt] ON [PayReceipt].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 3 LEFT JOIN [FMS_DebtorJournal] AS [PayJournal] ON [PayJournal].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 12 LEFT JOIN [FMS_InvoiceHeader] AS [PayCredit] ON [PayCredit].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 4 WHERE ([Txn].[DebtorID] = %DEBTOR_ID% OR (%IncludeChildDebtors% = 1 AND [Debtor].[ParentID] = %DEBTOR_ID%)) AND [TxnPeriod].[GLPeriod] <= %PERIOD%) AS [Lines] WHERE [Lines].[OS_BALANCE] <> 0 OR [Lines].[GLPeriod] = %PERIOD%) AS [DebtorAcctTxn]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A debtor''s statement: each posting up to period %PERIOD% of its documents still owing then, and every posting of the period; %DEBTOR_ID% the debtor, %IncludeChildDebtors% 1 with its children, %LangID% the language.', 'Debtor statement'),
('grdDebtorAcctTxn_Statement',
 'SELECT * FROM (SELECT [Lines].*, CASE WHEN [Lines].[PaymentReferenceID] = 0 OR [Lines].[PaymentReferenceID] = [Lines].[DocumentReferenceID] THEN [Lines].[Reference] END AS [OtherReference] FROM (SELECT [Txn].[ID], [Txn].[DebtorID], [Txn].[DocumentTypeID], [Txn].[DocumentReferenceID], [Txn].[PaymentTypeID], [Txn].[PaymentReferenceID], [Txn].[HideOnStatement], [Txn].[RecordDate] AS [RecDate], ISNULL([Txn].[TransactionDate], [Txn].[RecordDate]) AS [TxnDate], [Txn].[TransactionAmount] AS [TxnAmount], [TxnPeriod].[GLPeriod], ISNULL([TxnType_ML].[Description], ISNULL([TxnType].[Description], '''')) AS [TransType], ISNULL([DocType].[Code], '''') AS [DocType], ISNULL(CASE WHEN [Inv].[ID] IS NOT NULL THEN [Inv].[InvoiceNo] WHEN [Journal].[ID] IS NOT NULL THEN [Journal].[JournalNo] WHEN [Initial].[ID] IS NOT NULL THEN [Initial].[Reference] WHEN [Receipt].[ID] IS NOT NULL THEN [Receipt].[ReceiptNo] END, '''') AS [Reference], CASE WHEN [PayReceipt].[ID] IS NOT NULL THEN [PayReceipt].[ReceiptNo] WHEN [PayJournal].[ID] IS NOT NULL THEN [PayJournal].[JournalNo] WHEN [PayCredit].[ID] IS NOT NULL THEN [PayCredit].[InvoiceNo] END AS [PymtReference], (SELECT SUM([DocTxn].[TransactionAmount]) FROM [FMS_DebtorTransaction] AS [DocTxn] INNER JOIN [FMS_GL_Calendar] AS [DocPeriod] ON [DocPeriod].[ID] = [DocTxn].[GLPeriodID] WHERE [DocTxn].[DocumentTypeID] = [Txn].[DocumentTypeID] AND [DocTxn].[DocumentReferenceID] = [Txn].[DocumentReferenceID] AND [DocPeriod].[GLPeriod] <= %PERIOD%) AS [OS_BALANCE] FROM [FMS_DebtorTransaction] AS [Txn] INNER JOIN [FMS_GL_Calendar] AS [TxnPeriod] ON [TxnPeriod].[ID] = [Txn].[GLPeriodID] INNER JOIN [Debtor] ON [Debtor].[ID] = [Txn].[DebtorID] LEFT JOIN [Param] AS [TxnType] ON [TxnType].[ID] = [Txn].[TransactionTypeID] LEFT JOIN [Param_ML] AS [TxnType_ML] ON [TxnType_ML].[ParamID] = [TxnType].[ID] AND [TxnType_ML].[LanguageID] = %LangID% LEFT JOIN [Param] AS [DocType] ON [DocType].[ID] = [Txn].[DocumentTypeID] LEFT JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] IN (1, 4) LEFT JOIN [FMS_DebtorJournal] AS [Journal] ON [Journal].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] = 12 LEFT JOIN [FMS_DebtorInitialLoad] AS [Initial] ON [Initial].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] = 13 LEFT JOIN [FMS_CashReceiptsHeader] AS [Receipt] ON [Receipt].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] IN (3, 5, 6, 20) LEFT JOIN [Param] AS [PayType] ON [PayType].[ID] = [Txn].[PaymentTypeID] LEFT JOIN [FMS_CashReceiptsHeader] AS [PayReceipt] ON [PayReceipt].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 3 LEFT JOIN [FMS_DebtorJournal] AS [PayJournal] ON [PayJournal].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 12 LEFT JOIN [FMS_InvoiceHeader] AS [PayCredit] ON [PayCredit].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 4 WHERE ([Txn].[DebtorID] = %DEBTOR_ID% OR (%IncludeChildDebtors% = 1 AND [Debtor].[ParentID] = %DEBTOR_ID%)) AND [TxnPeriod].[GLPeriod] <= %PERIOD%) AS [Lines] WHERE [Lines].[OS_BALANCE] <> 0) AS [DebtorAcctTxn]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A debtor''s statement of outstanding documents only: each posting up to period %PERIOD% of its documents still owing then; %DEBTOR_ID%, %IncludeChildDebtors%, %LangID% as grdDebtorAcctTxn.', 'Debtor statement, outstanding only'),
('grdDebtorAcctTxn_InvOnly',
 'SELECT * FROM (SELECT [Lines].*, CASE WHEN [Lines].[PaymentReferenceID] = 0 OR [Lines].[PaymentReferenceID] = [Lines].[DocumentReferenceID] THEN [Lines].[Reference] END AS [OtherReference], CASE WHEN [Lines].[PaymentReferenceID] <> 0 AND [Lines].[PaymentReferenceID] <> [Lines].[DocumentReferenceID] THEN [Lines].[TxnAmount] END AS [PaymentAmount] FROM (SELECT [Txn].[ID], [Txn].[DebtorID], [Txn].[DocumentTypeID], [Txn].[DocumentReferenceID], [Txn].[PaymentTypeID], [Txn].[PaymentReferenceID], [Txn].[HideOnStatement], [Txn].[RecordDate] AS [RecDate], ISNULL([Txn].[TransactionDate], [Txn].[RecordDate]) AS [TxnDate], [Txn].[TransactionAmount] AS [TxnAmount], [TxnPeriod].[GLPeriod], ISNULL([TxnType_ML].[Description], ISNULL([TxnType].[Description], '''')) AS [TransType], ISNULL([DocType].[Code], '''') AS [DocType], ISNULL(CASE WHEN [Inv].[ID] IS NOT NULL THEN [Inv].[InvoiceNo] WHEN [Journal].[ID] IS NOT NULL THEN [Journal].[JournalNo] WHEN [Initial].[ID] IS NOT NULL THEN [Initial].[Reference] WHEN [Receipt].[ID] IS NOT NULL THEN [Receipt].[ReceiptNo] END, '''') AS [Reference], CASE WHEN [PayReceipt].[ID] IS NOT NULL THEN [PayReceipt].[ReceiptNo] WHEN [PayJournal].[ID] IS NOT NULL THEN [PayJournal].[JournalNo] WHEN [PayCredit].[ID] IS NOT NULL THEN [PayCredit].[InvoiceNo] END AS [PymtReference], (SELECT SUM([DocTxn].[TransactionAmount]) FROM [FMS_DebtorTransaction] AS [DocTxn] INNER JOIN [FMS_GL_Calendar] AS [DocPeriod] ON [DocPeriod].[ID] = [DocTxn].[GLPeriodID] WHERE [DocTxn].[DocumentTypeID] = [Txn].[DocumentTypeID] AND [DocTxn].[DocumentReferenceID] = [Txn].[DocumentReferenceID] AND [DocPeriod].[GLPeriod] <= %PERIOD%) AS [OS_BALANCE] FROM [FMS_DebtorTransaction] AS [Txn] INNER JOIN [FMS_GL_Calendar] AS [TxnPeriod] ON [TxnPeriod].[ID] = [Txn].[GLPeriodID] INNER JOIN [Debtor] ON [Debtor].[ID] = [Txn].[DebtorID] LEFT JOIN [Param] AS [TxnType] ON [TxnType].[ID] = [Txn].[TransactionTypeID] LEFT JOIN [Param_ML] AS [TxnType_ML] ON [TxnType_ML].[ParamID] = [TxnType].[ID] AND [TxnType_ML].[LanguageID] = %LangID% LEFT JOIN [Param] AS [DocType] ON [DocType].[ID] = [Txn].[DocumentTypeID] LEFT JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] IN (1, 4) LEFT JOIN [FMS_DebtorJournal] AS [Journal] ON [Journal].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] = 12 LEFT JOIN [FMS_DebtorInitialLoad] AS [Initial] ON [Initial].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] = 13 LEFT JOIN [FMS_CashReceiptsHeader] AS [Receipt] ON [Receipt].[ID] = [Txn].[DocumentReferenceID] AND [DocType].[NumField1] IN (3, 5, 6, 20) LEFT JOIN [Param] AS [PayType] ON [PayType].[ID] = [Txn].[PaymentTypeID] LEFT JOIN [FMS_CashReceiptsHeader] AS [PayReceipt] ON [PayReceipt].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 3 LEFT JOIN [FMS_DebtorJournal] AS [PayJournal] ON [PayJournal].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 12 LEFT JOIN [FMS_InvoiceHeader] AS [PayCredit] ON [PayCredit].[ID] = [Txn].[PaymentReferenceID] AND [PayType].[NumField1] = 4 WHERE ([Txn].[DebtorID] = %DEBTOR_ID% OR (%IncludeChildDebtors% = 1 AND [Debtor].[ParentID] = %DEBTOR_ID%)) AND [TxnPeriod].[GLPeriod] <= %PERIOD%) AS [Lines] WHERE [Lines].[OS_BALANCE] <> 0 OR [Lines].[GLPeriod] = %PERIOD%) AS [DebtorAcctTxn]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A debtor''s invoice statement: as grdDebtorAcctTxn, with each payment''s amount as PaymentAmount.', 'Debtor invoice statement')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth])
VALUES ('grdCashReceiptAllocation', 'InvoiceNo', 'Invoice', '', 1, 100),
       ('grdCashReceiptAllocation', 'DocTypeCode', 'Type', '', 2, 60),
       ('grdCashReceiptAllocation', 'DocReference', 'Document', '', 3, 120),
       ('grdCashReceiptAllocation', 'DocumentDate', 'Date', 'd', 4, 90),
       ('grdCashReceiptAllocation', 'Amount', 'Paid', 'N2', 5, 90),
       ('grdCashReceiptAllocation', 'DiscountAmount', 'Discount', 'N2', 6, 90),
       ('grdCashReceiptAllocation', 'Notes', 'Notes', '', 7, 200),
       ('grdCashReceiptLines', 'Debtor', 'Debtor', '', 1, 90),
       ('grdCashReceiptLines', 'DocType', 'Type', '', 2, 100),
       ('grdCashReceiptLines', 'DocumentNo', 'Document', '', 3, 110),
       ('grdCashReceiptLines', 'Reference', 'Reference', '', 4, 150),
       ('grdCashReceiptLines', 'DocumentDate', 'Date', 'd', 5, 90),
       ('grdCashReceiptLines', 'AmountPaid', 'Paid', 'N2', 6, 90),
       ('grdCashReceiptLines', 'DiscountAllowed', 'Discount', 'N2', 7, 90),
       ('grdCashReceiptLines', 'Adjustments', 'Adjustments', 'N2', 8, 90),
       ('grdCashReceiptLines', 'WithholdingTaxAmount', 'Withholding tax', 'N2', 9, 90),
       ('grdCreditorPaymentLines', 'Reference', 'Reference', '', 1, 150),
       ('grdCreditorPaymentLines', 'OriginalDate', 'Date', 'd', 2, 90),
       ('grdCreditorPaymentLines', 'DueDate', 'Due', 'd', 3, 90),
       ('grdCreditorPaymentLines', 'OriginalAmount', 'Amount', 'N2', 4, 90),
       ('grdCreditorPaymentLines', 'AmountPaid', 'Paid', 'N2', 5, 90),
       ('grdCreditorPaymentLines', 'Adjustments', 'Adjustments', 'N2', 6, 90),
       ('grdCreditorPaymentLines', 'WithholdingTaxAmount', 'Withholding tax', 'N2', 7, 90),
       ('grdCreditorPaymentLines', 'PaymentReference', 'Payment reference', '', 8, 150)
GO
-- The files attached to an e-mailed invoice (clsInvoiceAttachment.CreateAttachment, from clsEmailLog): a warehouse invoice's lines,
-- and a consignment invoice's consignments (a line's NumField1 its consignment); %InvoiceID% the invoice.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('frmWarehouseInvoice_FileAttachment',
 'SELECT [Inv].[InvoiceNo], [Line].[LineID] AS [Line], ISNULL([Line].[TextField1], '''') AS [Document], [Line].[DateField1] AS [DocumentDate], ISNULL([Line].[Notes], '''') AS [Description], [Line].[Qty] AS [Quantity], [Line].[NumField2] AS [SubTotal], [Line].[NumField3] AS [Tax], [Line].[Amount] AS [Total] FROM [FMS_InvoiceLines] AS [Line] INNER JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Line].[InvoiceHeaderID] WHERE [Line].[InvoiceHeaderID] = %InvoiceID% ORDER BY [Line].[LineID]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A warehouse invoice''s lines: %InvoiceID% the invoice.', 'Warehouse invoice attachment'),
('frmConsignmentInvoice_ConsignmentListing',
 'SELECT [Inv].[InvoiceNo], ISNULL([Con].[Consignment_Number], '''') AS [ConsignmentNo], [Con].[Consignment_Date] AS [ConsignmentDate], ISNULL([Con].[CustomerReference], '''') AS [CustomerReference], ISNULL([Con].[SenderName], '''') AS [Sender], ISNULL([Con].[ReceiverName], '''') AS [Receiver], [Line].[Amount] AS [Total] FROM [FMS_InvoiceLines] AS [Line] INNER JOIN [FMS_InvoiceHeader] AS [Inv] ON [Inv].[ID] = [Line].[InvoiceHeaderID] LEFT JOIN [TMS_Consignment] AS [Con] ON [Con].[ID] = [Line].[NumField1] WHERE [Line].[InvoiceHeaderID] = %InvoiceID% ORDER BY [Line].[LineID]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'A consignment invoice''s consignments: %InvoiceID% the invoice.', 'Consignment invoice attachment')
GO
-- The cash receipt statuses (NumField1 holds e_CashReceiptStatus): a rolled-back receipt is Corrected, its reversal Correcting.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CASH_RECEIPT_STATUS', 'ENT', 'Entered', 0), ('CASH_RECEIPT_STATUS', 'CORR', 'Corrected', 1), ('CASH_RECEIPT_STATUS', 'CRNG', 'Correcting', 2)
GO
-- The debtor statement's layout (DEBTOR_ACCOUNT_PRINTINGFORMAT, clsDebtorAccountPrint): each Code a section, TextField4 its
-- markup, NumField1 its height and NumField2 the page height (DocumentHeader); the lines stand at %LineY1% from the page top.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated])
VALUES ('DEBTOR_ACCOUNT_PRINTINGFORMAT', 'DocumentHeader', 'Statement header',
 '<REPORT WIDTH="210" HEIGHT="297" FONT-NAME="Arial" FONT-SIZE="9"><HEADER HEIGHT="0"><LABEL X="10" Y="10" WIDTH="100" HEIGHT="8" FONT-SIZE="14" FONT-BOLD="TRUE">Statement</LABEL><LABEL X="120" Y="10" WIDTH="80" HEIGHT="6" ALIGN="RIGHT">%StatementPeriod% %StatementEndDate%</LABEL><LABEL X="10" Y="22" WIDTH="90" HEIGHT="20" WRAP-TEXT="TRUE">%CompanyInfo%</LABEL><LABEL X="110" Y="22" WIDTH="90" HEIGHT="25" WRAP-TEXT="TRUE">%DebtorDetails%</LABEL><LABEL X="10" Y="52" WIDTH="25" HEIGHT="5" FONT-BOLD="TRUE">Date</LABEL><LABEL X="36" Y="52" WIDTH="33" HEIGHT="5" FONT-BOLD="TRUE">Type</LABEL><LABEL X="70" Y="52" WIDTH="48" HEIGHT="5" FONT-BOLD="TRUE">Reference</LABEL><LABEL X="120" Y="52" WIDTH="24" HEIGHT="5" ALIGN="RIGHT" FONT-BOLD="TRUE">Debit</LABEL><LABEL X="145" Y="52" WIDTH="24" HEIGHT="5" ALIGN="RIGHT" FONT-BOLD="TRUE">Credit</LABEL><LABEL X="170" Y="52" WIDTH="30" HEIGHT="5" ALIGN="RIGHT" FONT-BOLD="TRUE">Balance</LABEL><LINE X1="10" Y1="58" X2="200" Y2="58"/></HEADER>',
 60, 297, GETDATE()),
('DEBTOR_ACCOUNT_PRINTINGFORMAT', 'DebtorName', 'Debtor heading',
 '<BODY HEIGHT="0"><LABEL X="10" Y="%LineY1%" WIDTH="150" HEIGHT="5" FONT-BOLD="TRUE">%DebtorNo% %DebtorName%</LABEL></BODY>', 6, 0, GETDATE()),
('DEBTOR_ACCOUNT_PRINTINGFORMAT', 'LineDetail', 'Statement line',
 '<BODY HEIGHT="0"><LABEL X="10" Y="%LineY1%" WIDTH="25" HEIGHT="5">%RecDate%</LABEL><LABEL X="36" Y="%LineY1%" WIDTH="33" HEIGHT="5">%TransType%</LABEL><LABEL X="70" Y="%LineY1%" WIDTH="48" HEIGHT="5">%Reference%</LABEL><LABEL X="120" Y="%LineY1%" WIDTH="24" HEIGHT="5" ALIGN="RIGHT">%Debit%</LABEL><LABEL X="145" Y="%LineY1%" WIDTH="24" HEIGHT="5" ALIGN="RIGHT">%Credit%</LABEL><LABEL X="170" Y="%LineY1%" WIDTH="30" HEIGHT="5" ALIGN="RIGHT">%OS_BALANCE%</LABEL></BODY>', 5, 0, GETDATE()),
('DEBTOR_ACCOUNT_PRINTINGFORMAT', 'PageFooter', 'Page footer',
 '<FOOTER HEIGHT="0"><LABEL X="10" Y="282" WIDTH="190" HEIGHT="5" ALIGN="CENTER">Continued: page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 20, 0, GETDATE()),
('DEBTOR_ACCOUNT_PRINTINGFORMAT', 'DocumentFooter', 'Statement footer with the ageing',
 '<FOOTER HEIGHT="0"><LINE X1="10" Y1="262" X2="200" Y2="262"/><LABEL X="10" Y="264" WIDTH="30" HEIGHT="5">Current</LABEL><LABEL X="42" Y="264" WIDTH="30" HEIGHT="5">30 days</LABEL><LABEL X="74" Y="264" WIDTH="30" HEIGHT="5">60 days</LABEL><LABEL X="106" Y="264" WIDTH="30" HEIGHT="5">90 days</LABEL><LABEL X="138" Y="264" WIDTH="30" HEIGHT="5">120 days</LABEL><LABEL X="170" Y="264" WIDTH="30" HEIGHT="5" FONT-BOLD="TRUE">Total due</LABEL><LABEL X="10" Y="270" WIDTH="30" HEIGHT="5">%CURRENT%</LABEL><LABEL X="42" Y="270" WIDTH="30" HEIGHT="5">%OVERDUE30%</LABEL><LABEL X="74" Y="270" WIDTH="30" HEIGHT="5">%OVERDUE60%</LABEL><LABEL X="106" Y="270" WIDTH="30" HEIGHT="5">%OVERDUE90%</LABEL><LABEL X="138" Y="270" WIDTH="30" HEIGHT="5">%OVERDUE120%</LABEL><LABEL X="170" Y="270" WIDTH="30" HEIGHT="5" FONT-BOLD="TRUE">%TOTALDUE%</LABEL><LABEL X="10" Y="282" WIDTH="190" HEIGHT="5" ALIGN="CENTER">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 35, 0, GETDATE())
GO
-- ==== Manufacturing (MFG, FML, QA): tables, functions, procedures and stored statements ====
-- (issue 16 writes here)
-- Employees (clsEmployee) and their names by language; time cards and shift notes point at them.
CREATE TABLE [Employee] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EmployeeTypeID] INT NOT NULL DEFAULT 0,
    [EmployeeNo] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [IsCounterStaff] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [AddressID] INT NOT NULL DEFAULT 0,
    [PricingDebtorID] INT NOT NULL DEFAULT 0,
    [CardNumber] NVARCHAR(255) NULL,
    [MaxDiscount] FLOAT NOT NULL DEFAULT 0,
    [DefaultWarehouseID] INT NOT NULL DEFAULT 0,
    [DefaultDepotID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [Employee_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [EmployeeNo] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL
)
GO
-- QA questions with their multiple-choice options, and the question sets that list them (clsQA_Question, clsQA_QuestionSet).
CREATE TABLE [QA_Question] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Question] NVARCHAR(255) NULL,
    [AnswerType] INT NOT NULL DEFAULT 0,
    [ExpectedAnswerFrom] FLOAT NOT NULL DEFAULT 0,
    [ExpectedAnswerTo] FLOAT NOT NULL DEFAULT 0,
    [AnswerRequiredFlag] INT NOT NULL DEFAULT 0,
    [IncorrectPrompt] NVARCHAR(255) NULL,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [SpawnCorrectQuestionID] INT NOT NULL DEFAULT 0,
    [SpawnIncorrectQuestionID] INT NOT NULL DEFAULT 0,
    [DataFieldLinkID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [QA_QuestionMultipleChoice] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [QuestionID] INT NOT NULL DEFAULT 0,
    [DisplayOrder] INT NOT NULL DEFAULT 0,
    [OptionText] NVARCHAR(255) NULL,
    [CorrectFlag] INT NOT NULL DEFAULT 0,
    [IncorrectFlag] INT NOT NULL DEFAULT 0,
    [IncorrectPrompt] NVARCHAR(255) NULL,
    [SelectedQuestionID] INT NOT NULL DEFAULT 0,
    [UnSelectedQuestionID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [QA_QuestionSet] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ExternalReference] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [IsDefaultForType] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [QA_QuestionSetLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [LineNo] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0
)
GO
-- QA answers (pre-trip checks through QA) and their lines, one per question.
CREATE TABLE [QA_Answer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [VehicleTypeID] INT NOT NULL DEFAULT 0,
    [AnswerTime] DATETIME NULL,
    [SignatureImage] VARBINARY(MAX) NULL
)
GO
CREATE TABLE [QA_AnswerLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LineNo] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0,
    [AnswerValue] INT NOT NULL DEFAULT 0,
    [PreTripAnswerID] INT NOT NULL DEFAULT 0,
    [GPSAnswerValue] INT NOT NULL DEFAULT 0,
    [ManualEditFlag] INT NOT NULL DEFAULT 0
)
GO
-- QA master properties, the property sets that group them, and the values recorded for a product batch.
CREATE TABLE [QA_MasterProperties] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Property] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [CategoryPID] INT NOT NULL DEFAULT 0,
    [SectionText] NVARCHAR(255) NULL,
    [SectionPID] INT NOT NULL DEFAULT 0,
    [CategoryText] NVARCHAR(255) NULL,
    [ValueTypePID] INT NOT NULL DEFAULT 0,
    [ValueRequiredFlag] INT NOT NULL DEFAULT 0,
    [ExampleTextValue] NVARCHAR(255) NULL,
    [DisplayOrder] FLOAT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [UnitTypeID] INT NOT NULL DEFAULT 0,
    [ShortDesc] NVARCHAR(255) NULL
)
GO
CREATE TABLE [QA_PropertySet] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [QA_PropertySetLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PropertySetID] INT NOT NULL DEFAULT 0,
    [LineNo] INT NOT NULL DEFAULT 0,
    [MasterPropertyID] INT NOT NULL DEFAULT 0,
    [DisplayOrder] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [QA_PropertyValue] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [Serial_Batch] NVARCHAR(255) NULL,
    [MfgDate] DATETIME NULL,
    [UseByDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [QA_PropertyValueLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PropertyValueID] INT NOT NULL DEFAULT 0,
    [MasterPropertyID] INT NOT NULL DEFAULT 0,
    [LineNo] INT NOT NULL DEFAULT 0,
    [ValueText] NVARCHAR(255) NULL,
    [ValueNumber] FLOAT NOT NULL DEFAULT 0,
    [ValueNotes] NVARCHAR(255) NULL
)
GO
CREATE TABLE [QA_ProductLabTest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [LabTestID] INT NOT NULL DEFAULT 0
)
GO
-- Production QA: answers to a question set for a batch card, work centre or equipment, positive release, QC interval readings (t0..t23).
CREATE TABLE [FML_QAAnswer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [AnswerDate] DATETIME NULL,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [EquipmentID] INT NOT NULL DEFAULT 0,
    [PositiveReleaseHeaderID] INT NOT NULL DEFAULT 0,
    [ReferenceType] INT NOT NULL DEFAULT 0,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [AnswerIndex] INT NOT NULL DEFAULT 0,
    [AllAnswersAcceptable] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [SupervisorSignID] INT NOT NULL DEFAULT 0,
    [SupervisorSignDate] DATETIME NULL
)
GO
CREATE TABLE [FML_QAAnswerLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FML_QAAnswerID] INT NOT NULL DEFAULT 0,
    [QuestionSetLineID] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0,
    [Question] NVARCHAR(255) NULL,
    [AnswerType] INT NOT NULL DEFAULT 0,
    [AnswerText] NVARCHAR(MAX) NULL,
    [AnswerNumber] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [QuestionSetLineNo] INT NOT NULL DEFAULT 0,
    [SpawnedFromQuestionID] INT NOT NULL DEFAULT 0,
    [DisplayOrder] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_PositiveReleaseHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [MfgDate] DATETIME NULL,
    [UseByDate] DATETIME NULL,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [CustomerOrderNo] NVARCHAR(255) NULL,
    [Printed] INT NOT NULL DEFAULT 0,
    [Released] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [EnteredDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdatedDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_QCIntervalRecord] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [AnswerDate] DATETIME NULL,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [AnswerIndex] INT NOT NULL DEFAULT 0,
    [ReferenceType] INT NOT NULL DEFAULT 0,
    [IntervalStartTime] DATETIME NULL,
    [IntervalMinutes] INT NOT NULL DEFAULT 0,
    [NumberOfIntervals] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [SupervisorSignID] INT NOT NULL DEFAULT 0,
    [SupervisorSignDate] DATETIME NULL,
    [FinishedProductID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_QCIntervalRecordLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FML_QCIntervalRecordID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [QuestionSetLineID] INT NOT NULL DEFAULT 0,
    [QuestionSetLineNo] INT NOT NULL DEFAULT 0,
    [QuestionID] INT NOT NULL DEFAULT 0,
    [Question] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [t0] NVARCHAR(255) NULL,
    [t1] NVARCHAR(255) NULL,
    [t2] NVARCHAR(255) NULL,
    [t3] NVARCHAR(255) NULL,
    [t4] NVARCHAR(255) NULL,
    [t5] NVARCHAR(255) NULL,
    [t6] NVARCHAR(255) NULL,
    [t7] NVARCHAR(255) NULL,
    [t8] NVARCHAR(255) NULL,
    [t9] NVARCHAR(255) NULL,
    [t10] NVARCHAR(255) NULL,
    [t11] NVARCHAR(255) NULL,
    [t12] NVARCHAR(255) NULL,
    [t13] NVARCHAR(255) NULL,
    [t14] NVARCHAR(255) NULL,
    [t15] NVARCHAR(255) NULL,
    [t16] NVARCHAR(255) NULL,
    [t17] NVARCHAR(255) NULL,
    [t18] NVARCHAR(255) NULL,
    [t19] NVARCHAR(255) NULL,
    [t20] NVARCHAR(255) NULL,
    [t21] NVARCHAR(255) NULL,
    [t22] NVARCHAR(255) NULL,
    [t23] NVARCHAR(255) NULL
)
GO
-- Batch card statuses (clsBatchCardStatusVar, BATCH_CARD_STATUS) and master batch statuses (MASTER_BATCH_STATUS): NumField1 and Value hold eBatchCardStatus / eMasterBatchStatus.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('BATCH_CARD_STATUS', 'ENTERED', 'Entered', 1, '1'),
    ('BATCH_CARD_STATUS', 'COMPLETED', 'Completed', 2, '2'), ('BATCH_CARD_STATUS', 'INPROGRESS', 'In progress', 3, '3'),
    ('BATCH_CARD_STATUS', 'FORECAST', 'Forecast', 4, '4'), ('BATCH_CARD_STATUS', 'UPDATED', 'Updated', 5, '5'),
    ('BATCH_CARD_STATUS', 'PROPOSED', 'Proposed', 6, '6'), ('BATCH_CARD_STATUS', 'FORECASTPROP', 'Forecast proposed', 7, '7'),
    ('BATCH_CARD_STATUS', 'SETUP', 'Setup', 8, '8'), ('BATCH_CARD_STATUS', 'CONFIRMED', 'Confirmed', 9, '9'),
    ('BATCH_CARD_STATUS', 'CANCELLED', 'Cancelled', -1, '-1')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('MASTER_BATCH_STATUS', 'PROPFCST', 'Proposed forecast', 1, '1'),
    ('MASTER_BATCH_STATUS', 'FORECAST', 'Forecast', 2, '2'), ('MASTER_BATCH_STATUS', 'SCHEDULED', 'Scheduled', 3, '3'),
    ('MASTER_BATCH_STATUS', 'INPROGRESS', 'In progress', 4, '4'), ('MASTER_BATCH_STATUS', 'COMPLETED', 'Completed', 5, '5'),
    ('MASTER_BATCH_STATUS', 'CANCELLED', 'Cancelled', 6, '6'), ('MASTER_BATCH_STATUS', 'CHILDWIP', 'Child work in progress', 7, '7'),
    ('MASTER_BATCH_STATUS', 'ENTERED', 'Entered', 8, '8')
GO
-- Cost updates: the costs a product's update may take (MFG_COST_UPDATE_GROUPS, NumField1 holds eMFGCostUpdateGroup) and the
-- client preference group of its defaults (DEFAULT_METHOD, DRILL_DOWN, SHOW_...).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_COST_UPDATE_GROUPS', 'THEORY', 'Theoretical', 1),
    ('MFG_COST_UPDATE_GROUPS', 'ACTUAL', 'Last actual', 2), ('MFG_COST_UPDATE_GROUPS', 'AVERAGE', 'Average', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'MFG_COST_UPDATE', 'Manufacturing cost update')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [LastUpdated])
    SELECT 'CLIENT_PREFERENCES_FIELDS', 'DEFAULT_METHOD', 'The costs a cost update takes by default', [ID], 'MFG_COST_UPDATE_GROUPS', GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'MFG_COST_UPDATE'
GO
-- ---- (slips-a) the grid of products a cost update offers (frmCostUpdatePromptProd, grdCostUpdateProducts): a
-- tick per product (Selected, 1 or 0), then the product and its customer ----
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES
    ('grdCostUpdateProducts', 'Selected', 'Update', 0, 50), ('grdCostUpdateProducts', 'ProductCode', 'Product', 1, 100),
    ('grdCostUpdateProducts', 'ProductDesc', 'Description', 2, 220), ('grdCostUpdateProducts', 'CustomerCode', 'Customer', 3, 90),
    ('grdCostUpdateProducts', 'CustomerDesc', 'Customer name', 4, 180), ('grdCostUpdateProducts', 'ProductID', 'ProductID', 5, 0),
    ('grdCostUpdateProducts', 'CustomerID', 'CustomerID', 6, 0), ('grdCostUpdateProducts', 'RawMaterial', 'RawMaterial', 7, 0)
GO
-- MFG pick job statuses (clsPickJobStatusVar, MFG_PICK_JOB_STATUS): NumField1 and Value hold eBatchPickJobStatus.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('MFG_PICK_JOB_STATUS', 'PICKGEN', 'Pick generated', 1, '1'),
    ('MFG_PICK_JOB_STATUS', 'ISSUED', 'Issued', 2, '2'), ('MFG_PICK_JOB_STATUS', 'COMPLETED', 'Completed', 3, '3')
GO
-- The kinds of procedure line (clsProcedureLineTypeVar): NumField1 holds eProcedureLineType.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PROCEDURE_LINE_TYPE', 'PROD', 'Product', 1),
    ('PROCEDURE_LINE_TYPE', 'STD', 'Standard comment', 2), ('PROCEDURE_LINE_TYPE', 'FREE', 'Free comment', 3)
GO
-- Procedures (clsProcedure): the header per formula and issue, its lines, history, and the standard comments lines may show.
CREATE TABLE [FML_Procedure] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Active] INT NOT NULL DEFAULT 0,
    [DefaultEntry] INT NOT NULL DEFAULT 0,
    [FormulaID] INT NOT NULL DEFAULT 0,
    [IssueNo] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [FGWarehouseID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [Hours] FLOAT NOT NULL DEFAULT 0,
    [OverheadHours] FLOAT NOT NULL DEFAULT 0,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_ProcedureLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LineNumber] INT NOT NULL DEFAULT 0,
    [LineTypeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [CommentID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [ProcedureID] INT NOT NULL DEFAULT 0,
    [BlockText] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [FML_ProcedureHistory] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LogWhen] DATETIME NULL,
    [Action] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [ProcedureID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_StdComment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [BlockText] NVARCHAR(MAX) NULL,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [FML_StdComment_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StdCommentID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [BlockText] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [FML_FormulaContainer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FormulaID] INT NOT NULL DEFAULT 0,
    [ContainerID] INT NOT NULL DEFAULT 0
)
GO
-- Batch card parts: finished products, completion parts, load sequences, over-completion log, packages, staff and the plan header.
CREATE TABLE [FML_BatchCardProduct] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickedQty] FLOAT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [EstimatedQty] FLOAT NOT NULL DEFAULT 0,
    [ProdAltUOMID] INT NOT NULL DEFAULT 0,
    [SOHEstimatedQty] FLOAT NOT NULL DEFAULT 0,
    [SOHCompletedQty] FLOAT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchCardCompletePart] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [BatchCompletionID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [MixName] NVARCHAR(255) NULL,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [BatchCardPartsUsedID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [IssueNo] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchCardLoadSeq] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SeqPickedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BatchCardPartsUsedID] INT NOT NULL DEFAULT 0,
    [ReadyToLoad] INT NOT NULL DEFAULT 0,
    [SplitOriginalID] INT NOT NULL DEFAULT 0,
    [SeqUsedQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DoNotLoad] INT NOT NULL DEFAULT 0,
    [Sequence] INT NOT NULL DEFAULT 0,
    [StartTime] DATETIME NULL,
    [EndTime] DATETIME NULL,
    [BatchHasBeenSplit] INT NOT NULL DEFAULT 0,
    [ThisLoadComplete] INT NOT NULL DEFAULT 0,
    [LoadFullyUsed] INT NOT NULL DEFAULT 0,
    [UsedForOutputQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OutputQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OutputUOMID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchCardOverCompLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [DateLogged] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [BatchCardPartsUsedID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [TotalCompletionQty] FLOAT NOT NULL DEFAULT 0,
    [TotalIssued] FLOAT NOT NULL DEFAULT 0,
    [CompletionQty] FLOAT NOT NULL DEFAULT 0,
    [RequiredQty] FLOAT NOT NULL DEFAULT 0,
    [AvailableQty] FLOAT NOT NULL DEFAULT 0,
    [BatchOverCompPerc] FLOAT NOT NULL DEFAULT 0,
    [OverallPercOver] FLOAT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchCardPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [PackageNumberID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchCardStaff] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [ShiftStartDate] DATETIME NULL
)
GO
CREATE TABLE [FML_BatchCardStaffEmployee] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchCardStaffID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [StartDateTime] DATETIME NULL,
    [EndDateTime] DATETIME NULL,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchPlanHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TopMostMasterBatchID] INT NOT NULL DEFAULT 0,
    [MasterBatchID] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [UsingStartDate] DATETIME NULL,
    [UsingDueDate] DATETIME NULL,
    [UsingStartASAP] INT NOT NULL DEFAULT 0,
    [UsingHaveReadyBy] INT NOT NULL DEFAULT 0,
    [DateScheduleRun] DATETIME NULL,
    [ScheduledByUserID] INT NOT NULL DEFAULT 0,
    [DateScheduleUpdated] DATETIME NULL,
    [UpdatedByUserID] INT NOT NULL DEFAULT 0
)
GO
-- Batch pick jobs: lines, the batches and bins picked, and the finished products.
CREATE TABLE [FML_BatchPickJobLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchPickJobID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [MixName] NVARCHAR(255) NULL,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [SOHQuantity] FLOAT NOT NULL DEFAULT 0,
    [IsPackaging] INT NOT NULL DEFAULT 0,
    [IsPrePack] INT NOT NULL DEFAULT 0,
    [NeededQty] FLOAT NOT NULL DEFAULT 0,
    [NeededSOHQty] FLOAT NOT NULL DEFAULT 0,
    [PendingQty] FLOAT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchPickJobBatchBin] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SerialBatch] NVARCHAR(255) NULL,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [PendingQty] FLOAT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [MfgDate] DATETIME NULL,
    [BatchPickJobLineID] INT NOT NULL DEFAULT 0,
    [SOHQuantity] FLOAT NOT NULL DEFAULT 0,
    [ProdWHBatchBinID] INT NOT NULL DEFAULT 0,
    [BatchPickJobID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_BatchPickJobFinProd] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BatchPickJobID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProdAltUOMID] INT NOT NULL DEFAULT 0,
    [PickQty] FLOAT NOT NULL DEFAULT 0,
    [SOHPickQty] FLOAT NOT NULL DEFAULT 0
)
GO
-- Equipment with its properties, downtime, shift notes and the touch screen logs.
CREATE TABLE [FML_Equipment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [Model] NVARCHAR(255) NULL,
    [Serial] NVARCHAR(255) NULL,
    [PartNumber] NVARCHAR(255) NULL,
    [Manufacturer] NVARCHAR(255) NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [PurchaseDate] DATETIME NULL,
    [EquipImage] VARBINARY(MAX) NULL,
    [GeneralPropSetID] INT NOT NULL DEFAULT 0,
    [TestingQuSetID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_EquipProperty] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EquipmentID] INT NOT NULL DEFAULT 0,
    [PropertySetID] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [UpdatedDate] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_EquipPropertyLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EquipPropertyID] INT NOT NULL DEFAULT 0,
    [MasterPropertyID] INT NOT NULL DEFAULT 0,
    [LineNo] INT NOT NULL DEFAULT 0,
    [ValueText] NVARCHAR(255) NULL,
    [ValueNumber] FLOAT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_Downtime] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ShiftStartTime] DATETIME NULL,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [StartTime] DATETIME NULL,
    [EndTime] DATETIME NULL,
    [Reason] NVARCHAR(255) NULL,
    [DurationMinutes] INT NOT NULL DEFAULT 0,
    [ReasonCodePID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [QuestionSetID] INT NOT NULL DEFAULT 0,
    [FML_QAAnswerID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [FML_Notes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DateCreated] DATETIME NULL,
    [DateUpdated] DATETIME NULL,
    [ShiftStartDate] DATETIME NULL,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [NoteType] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [FML_TSBatchLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [ShiftStartDate] DATETIME NULL,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [CurrentUserID] INT NOT NULL DEFAULT 0,
    [StartDateTime] DATETIME NULL,
    [EndDateTime] DATETIME NULL
)
GO
-- Routing (clsRoutingDetail): the routing of a BOM, its operations and their standard comments.
CREATE TABLE [MFG_RoutingDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Active] INT NOT NULL DEFAULT 0,
    [BOMID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [DefaultEntry] INT NOT NULL DEFAULT 0,
    [IssueNo] INT NOT NULL DEFAULT 0,
    [BatchSize] FLOAT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [FGWarehouseID] INT NOT NULL DEFAULT 0,
    [BudgetHours] FLOAT NOT NULL DEFAULT 0,
    [BudgetAmount] FLOAT NOT NULL DEFAULT 0,
    [DebitMaterial] INT NOT NULL DEFAULT 0,
    [CreditFinishedGoods] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [MFG_RoutingOperation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SetupHours] FLOAT NOT NULL DEFAULT 0,
    [FabricationHours] FLOAT NOT NULL DEFAULT 0,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NULL,
    [OperationNo] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [OperationDesc] NVARCHAR(255) NULL,
    [RoutingDetailID] INT NOT NULL DEFAULT 0,
    [BOMNodeID] INT NOT NULL DEFAULT 0,
    [ProcessUnitCost] FLOAT NOT NULL DEFAULT 0,
    [ProcessTotalCost] FLOAT NOT NULL DEFAULT 0,
    [DrawingReference] NVARCHAR(255) NULL,
    [UnitLength] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitWidth] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitCount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OperationTypeID] INT NOT NULL DEFAULT 0,
    [CommentID] INT NOT NULL DEFAULT 0,
    [BlockText] NVARCHAR(MAX) NULL,
    [MoveTo] NVARCHAR(255) NULL
)
GO
CREATE TABLE [MFG_StdComment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [BlockText] NVARCHAR(MAX) NULL,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [MFG_StdComment_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StdCommentID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [BlockText] NVARCHAR(MAX) NULL
)
GO
-- MFG pick jobs: the header, lines and the batches and bins picked.
CREATE TABLE [MFG_PickJob] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickNumber] NVARCHAR(255) NULL,
    [JobID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [PickDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [PickQty] FLOAT NOT NULL DEFAULT 0,
    [OutstandingFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_PickJobLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickJobID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SOHQuantity] FLOAT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NULL,
    [Quantity] FLOAT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_PickJobBatchBin] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PickJobID] INT NOT NULL DEFAULT 0,
    [PickJobLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [SOHQuantity] FLOAT NOT NULL DEFAULT 0,
    [ProdWHBatchBinID] INT NOT NULL DEFAULT 0
)
GO
-- Time cards by employee, job or batch card, and their start/finish details.
CREATE TABLE [MFG_TimeCard] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UpdatedFlag] INT NOT NULL DEFAULT 0,
    [JobID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [TimeCardDate] DATETIME NULL,
    [NormalHours] FLOAT NOT NULL DEFAULT 0,
    [TimeHalfHours] FLOAT NOT NULL DEFAULT 0,
    [DoubleHours] FLOAT NOT NULL DEFAULT 0,
    [BatchCardID] INT NOT NULL DEFAULT 0,
    [ShiftID] INT NOT NULL DEFAULT 0,
    [WorkedFullShiftFlag] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_TimeCardDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TimeCardID] INT NOT NULL DEFAULT 0,
    [StartDateTime] DATETIME NULL,
    [EndDateTime] DATETIME NULL,
    [TimeCardDetailTypePID] INT NOT NULL DEFAULT 0,
    [TimeCardUpdatedFlag] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL
)
GO
-- Cost updates (clsMFG_CostUpdate): the run and its recommended costs per product.
CREATE TABLE [MFG_CostUpdate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FolioNo] NVARCHAR(255) NULL,
    [UpdateNo] NVARCHAR(255) NULL,
    [CostDate] DATETIME NULL,
    [ReportGroupID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [UpdatedSinceDate] DATETIME NULL,
    [ManufactSinceFlag] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [DefaultMethod] INT NOT NULL DEFAULT 0,
    [ShowTheoryCols] INT NOT NULL DEFAULT 0,
    [ShowLastActualCols] INT NOT NULL DEFAULT 0,
    [ShowAverageCols] INT NOT NULL DEFAULT 0,
    [ShowVarianceCols] INT NOT NULL DEFAULT 0,
    [ShowMaterial] INT NOT NULL DEFAULT 0,
    [ShowLabour] INT NOT NULL DEFAULT 0,
    [ShowOverhead] INT NOT NULL DEFAULT 0,
    [ShowExternal] INT NOT NULL DEFAULT 0,
    [ShowPackaging] INT NOT NULL DEFAULT 0,
    [ShowTotal] INT NOT NULL DEFAULT 0,
    [FormulaFlag] INT NOT NULL DEFAULT 0,
    [CustomerCostFlag] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [CustomerStockOnly] INT NOT NULL DEFAULT 0,
    [AddPercToMaterialCost] FLOAT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_CostUpdateLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [CostUpdateID] INT NOT NULL DEFAULT 0,
    [UpdateFlag] INT NOT NULL DEFAULT 0,
    [ManualFlag] INT NOT NULL DEFAULT 0,
    [RecommMaterialCost] FLOAT NOT NULL DEFAULT 0,
    [RecommLabourCost] FLOAT NOT NULL DEFAULT 0,
    [RecommOverheadCost] FLOAT NOT NULL DEFAULT 0,
    [RecommExternalCost] FLOAT NOT NULL DEFAULT 0,
    [RecommPackagingCost] FLOAT NOT NULL DEFAULT 0,
    [RecommTotalCost] FLOAT NOT NULL DEFAULT 0
)
GO
-- Work centre bin ranges, chassis, floor plans and job product colours.
CREATE TABLE [MFG_WorkCentreBins] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Ranking] INT NOT NULL DEFAULT 0,
    [BinLocationFromID] INT NOT NULL DEFAULT 0,
    [BinLocationToID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_Chassis] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JobID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SalesOrderLineID] INT NOT NULL DEFAULT 0,
    [PlyColourID] INT NOT NULL DEFAULT 0,
    [CushionColourID] INT NOT NULL DEFAULT 0,
    [Awning] INT NOT NULL DEFAULT 0,
    [ChassisTypeID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedDate] DATETIME NULL
)
GO
CREATE TABLE [MFG_FloorPlan] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [SecondDescription] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdatedDate] DATETIME NULL
)
GO
CREATE TABLE [MFG_JobProductColour] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JobID] INT NOT NULL DEFAULT 0,
    [ProductColourObjectID] INT NOT NULL DEFAULT 0,
    [ProductMaterialID] INT NOT NULL DEFAULT 0,
    [IsAllMaterials] INT NOT NULL DEFAULT 0,
    [ProductColourID] INT NOT NULL DEFAULT 0,
    [AutoSubstituteOnChangeOfColour] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
-- Production lines: years, calendar periods and days, cycles with their lines and variants, product groups, and the production schedule.
CREATE TABLE [MFG_ProductionLineYear] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductionLineID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [StartDate] DATETIME NULL,
    [Name] NVARCHAR(255) NULL,
    [EndDate] DATETIME NULL,
    [NoOfPeriods] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [ParentYearID] INT NOT NULL DEFAULT 0,
    [RevisionNumber] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_ProductionLineCalendar] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductionLineYearID] INT NOT NULL DEFAULT 0,
    [PeriodCode] NVARCHAR(255) NULL,
    [PeriodStartDate] DATETIME NULL,
    [PeriodEndDate] DATETIME NULL,
    [PeriodName] NVARCHAR(255) NULL,
    [PeriodShortName] NVARCHAR(255) NULL,
    [PeriodStatusID] INT NOT NULL DEFAULT 0,
    [DefaultDailyQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DefaultDailyStages] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_ProductionLineDay] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductionLineYearID] INT NOT NULL DEFAULT 0,
    [DayDate] DATETIME NULL,
    [UnAvailableStatusID] INT NOT NULL DEFAULT 0,
    [DefaultDailyQty] INT NOT NULL DEFAULT 0,
    [DefaultDailyStages] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_ProductionLineCycle] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductLineID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [Revision] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL
)
GO
CREATE TABLE [MFG_ProductionLineCycleLines] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductionLineID] INT NOT NULL DEFAULT 0,
    [Position] INT NOT NULL DEFAULT 0,
    [Qty] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ProductLineCycleID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_ProductionLineCycleVariant] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [BOMID] INT NOT NULL DEFAULT 0,
    [Position] INT NOT NULL DEFAULT 0,
    [Qty] INT NOT NULL DEFAULT 0,
    [ProductLineCycleLineID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_ProductionLineGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductionLineID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [MFG_ProductionSchedule] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ScheduleDate] DATETIME NULL,
    [VIN] NVARCHAR(255) NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [BOMID] INT NOT NULL DEFAULT 0,
    [RunNumber] NVARCHAR(255) NULL,
    [OnLineDate] DATETIME NULL,
    [OffLineDate] DATETIME NULL,
    [OnLineSequence] INT NOT NULL DEFAULT 0,
    [AssemblyOrder] INT NOT NULL DEFAULT 0,
    [ProductionLineID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [IsRecalculateDates] INT NOT NULL DEFAULT 0,
    [IsCancelled] INT NOT NULL DEFAULT 0,
    [ProductionLineCycleVariantID] INT NOT NULL DEFAULT 0
)
GO

-- A customer's own costs of a product from EffectiveDate on (lib/Pricing's cls_CustomerProductCost; customer cost updates, clsMFG_CostUpdate).
CREATE TABLE [CustomerProductCost] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [EffectiveDate] DATETIME NULL,
    [CostPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [MaterialCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LabourCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [OverheadCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExternalProcCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PackagingCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
-- Where a completion or a plan falls (dbo.GetCompletionShiftDetails(date, ShiftID), CROSS APPLY in clsBatchCardPlan,
-- clsBatchCardCompletion, clsPlanMoveScheduledItems, clsShiftPlanning, clsTimeCard, clsModifyTraceabilityFunction):
-- the start of the shift that holds the date (a date alone is the shift starting that day; a time up to the end of an
-- overnight shift belongs to the shift that started the day before), that start's date, and the reporting date (the
-- start date moved on by the shift's ReportingDateAdjust days). No row for an unknown shift.
CREATE FUNCTION dbo.GetCompletionShiftDetails (@CompletionDate DATETIME, @ShiftID INT)
RETURNS TABLE
AS
RETURN (
    SELECT [D].[ShiftStartDateTime],
           CAST(CAST([D].[ShiftStartDateTime] AS DATE) AS DATETIME) AS [ShiftStartDateOnly],
           DATEADD(day, [D].[ReportingDateAdjust], CAST(CAST([D].[ShiftStartDateTime] AS DATE) AS DATETIME)) AS [ShiftReportingDate]
    FROM (SELECT DATEADD(minute, [M].[StartMinutes],
                     DATEADD(day, CASE WHEN [M].[Minutes] > 0 AND [M].[EndMinutes] < [M].[StartMinutes] AND [M].[Minutes] <= [M].[EndMinutes] THEN -1 ELSE 0 END, [M].[Day])) AS [ShiftStartDateTime],
                 [M].[ReportingDateAdjust]
          FROM (SELECT CAST(CAST(@CompletionDate AS DATE) AS DATETIME) AS [Day],
                       DATEDIFF(minute, CAST(CAST(@CompletionDate AS DATE) AS DATETIME), @CompletionDate) AS [Minutes],
                       DATEDIFF(minute, CAST(CAST([Shift].[StartTime] AS DATE) AS DATETIME), [Shift].[StartTime]) AS [StartMinutes],
                       DATEDIFF(minute, CAST(CAST([Shift].[EndTime] AS DATE) AS DATETIME), [Shift].[EndTime]) AS [EndMinutes],
                       [Shift].[ReportingDateAdjust]
                FROM [Shift]
                WHERE [Shift].[ID] = @ShiftID) AS [M]) AS [D]
)
GO
-- The batch cards of a master batch and all their sub batches (EXEC FML_MasterBatchGetSubBatches in clsMasterBatch and
-- clsMasterBatchPlanning): one row of two comma lists in the same order, the batch card IDs and their dependency depth
-- (1 for the master batch's own cards, one more for each level of sub batch below), deepest first, so a caller that
-- reads the lists from the end meets each parent before its children. Empty lists when there are none.
CREATE PROCEDURE FML_MasterBatchGetSubBatches
    @MasterBatchID INT
AS
BEGIN
    WITH [SubBatches] ([ID], [Depth]) AS (
        SELECT [BC].[ID], 1
        FROM [FML_BatchCard] [BC]
        WHERE [BC].[MasterBatchID] = @MasterBatchID
          AND NOT EXISTS (SELECT 1 FROM [FML_BatchCard] [P]
                          WHERE [P].[ID] = [BC].[ParentBatchCardID] AND [P].[ID] <> [BC].[ID] AND [P].[MasterBatchID] = @MasterBatchID)
        UNION ALL
        SELECT [C].[ID], [S].[Depth] + 1
        FROM [FML_BatchCard] [C]
        INNER JOIN [SubBatches] [S] ON [C].[ParentBatchCardID] = [S].[ID] AND [C].[ID] <> [S].[ID]
    )
    SELECT ISNULL(STRING_AGG(CAST([ID] AS NVARCHAR(MAX)), ',') WITHIN GROUP (ORDER BY [Depth] DESC, [ID]), '') AS [BatchCardIDs],
           ISNULL(STRING_AGG(CAST([Depth] AS NVARCHAR(MAX)), ',') WITHIN GROUP (ORDER BY [Depth] DESC, [ID]), '') AS [Depths]
    FROM [SubBatches]
END
GO
-- shared with warehouse: a quantity of a product in one of its units turned into its stock on hand unit
-- (dbo.ConvertToProductUOM(ProductID, UOMID, Qty)): times the ConversionQty of the product's [ProdAltUOM] row for that
-- The theoretical unit costs of a product made by its default formula (dbo.GetFormulaCosts in clsMFG_CostUpdate):
-- one row per product. Material and packaging: the formula's ingredient and packaging lines, each at its cost on the
-- date (the customer's cost when @PricingMethod is 1 and the customer has one; with @DrillDown 1 an ingredient made by
-- its own formula is costed through that formula's lines instead), over the units a base batch makes (BaseQty in the
-- formula's unit, turned into the product's stock unit). Labour and overhead: the default procedure's hours for the
-- product per base batch at the direct and overhead hourly rates of the formula's default work centre, over the same
-- units. External: 0 (a formula has no outside processes). @BestListOnly and @ShowZeroCosts are the list's display
-- choices: with @ShowZeroCosts 0 a product whose costs are all 0 gives no row.
CREATE FUNCTION dbo.GetFormulaCosts (@ProductID INT, @CostDate DATETIME, @DrillDown INT, @BestListOnly INT,
                                     @ShowZeroCosts INT, @PricingMethod INT, @CustomerID INT)
RETURNS TABLE
AS
RETURN
    WITH [Lines] ([ProductID], [Factor], [IsPackaging], [Depth]) AS (
        SELECT [L].[ProductID], CAST([L].[Quantity] AS FLOAT), [L].[IsPackaging], 1
        FROM [Product] [P]
        INNER JOIN [FML_FormulaLine] [L] ON [L].[FormulaID] = [P].[FormulaID] AND [L].[ProductID] > 0
        WHERE [P].[ID] = @ProductID
        UNION ALL
        SELECT [L].[ProductID], [X].[Factor] * [L].[Quantity] / [F].[BaseQty], [X].[IsPackaging], [X].[Depth] + 1
        FROM [Lines] [X]
        INNER JOIN [Product] [P] ON [P].[ID] = [X].[ProductID] AND [P].[FormulaID] > 0
        INNER JOIN [FML_Formula] [F] ON [F].[ID] = [P].[FormulaID] AND [F].[BaseQty] > 0
        INNER JOIN [FML_FormulaLine] [L] ON [L].[FormulaID] = [F].[ID] AND [L].[ProductID] > 0
        WHERE @DrillDown = 1 AND [X].[Depth] < 20
    ),
    [Costed] ([IsPackaging], [Cost]) AS (
        SELECT [X].[IsPackaging],
               [X].[Factor] * ISNULL(CASE WHEN @PricingMethod = 1 THEN
                                         (SELECT TOP 1 [CPC].[CostPrice] FROM [CustomerProductCost] [CPC]
                                          WHERE [CPC].[CustomerID] = @CustomerID AND [CPC].[ProductID] = [X].[ProductID] AND [CPC].[EffectiveDate] <= @CostDate
                                          ORDER BY [CPC].[EffectiveDate] DESC, [CPC].[ID] DESC)
                                     END, dbo.GetProductCost([X].[ProductID], @CostDate))
        FROM [Lines] [X]
        WHERE NOT (@DrillDown = 1 AND EXISTS (SELECT 1 FROM [Product] [P2]
                                              INNER JOIN [FML_Formula] [F2] ON [F2].[ID] = [P2].[FormulaID] AND [F2].[BaseQty] > 0
                                              INNER JOIN [FML_FormulaLine] [L2] ON [L2].[FormulaID] = [F2].[ID] AND [L2].[ProductID] > 0
                                              WHERE [P2].[ID] = [X].[ProductID]))
    ),
    [Batch] ([ProductID], [Units], [LabourHours], [OverheadHours], [DirectHour], [OverheadHour]) AS (
        SELECT [P].[ID],
               [F].[BaseQty] * ISNULL((SELECT TOP 1 [U].[ConversionQty] FROM [ProdAltUOM] [U] WHERE [U].[ProductID] = [P].[ID] AND [U].[UOMID] = [F].[UOMID] ORDER BY [U].[Active] DESC, [U].[ID]), 1),
               ISNULL((SELECT TOP 1 [PFP].[LabourHours] FROM [FML_Procedure] [PR]
                       INNER JOIN [FML_ProcedureFinProduct] [PFP] ON [PFP].[ProcedureID] = [PR].[ID] AND [PFP].[ProductID] = [P].[ID]
                       WHERE [PR].[FormulaID] = [F].[ID] AND [PR].[Active] = 1 ORDER BY [PR].[DefaultEntry] DESC, [PR].[IssueNo] DESC), 0),
               ISNULL((SELECT TOP 1 [PFP].[OverheadHours] FROM [FML_Procedure] [PR]
                       INNER JOIN [FML_ProcedureFinProduct] [PFP] ON [PFP].[ProcedureID] = [PR].[ID] AND [PFP].[ProductID] = [P].[ID]
                       WHERE [PR].[FormulaID] = [F].[ID] AND [PR].[Active] = 1 ORDER BY [PR].[DefaultEntry] DESC, [PR].[IssueNo] DESC), 0),
               ISNULL((SELECT TOP 1 [WC].[DirectHour] FROM [FML_FMWorkCentre] [FWC] INNER JOIN [MFG_WorkCentre] [WC] ON [WC].[ID] = [FWC].[WorkCentreID]
                       WHERE [FWC].[FormulaID] = [F].[ID] ORDER BY [FWC].[IsDefault] DESC, [FWC].[ID]), 0),
               ISNULL((SELECT TOP 1 [WC].[OverheadHour] FROM [FML_FMWorkCentre] [FWC] INNER JOIN [MFG_WorkCentre] [WC] ON [WC].[ID] = [FWC].[WorkCentreID]
                       WHERE [FWC].[FormulaID] = [F].[ID] ORDER BY [FWC].[IsDefault] DESC, [FWC].[ID]), 0)
        FROM [Product] [P]
        INNER JOIN [FML_Formula] [F] ON [F].[ID] = [P].[FormulaID] AND [F].[BaseQty] > 0
        WHERE [P].[ID] = @ProductID
    )
    SELECT [B].[ProductID],
           ISNULL((SELECT SUM([C].[Cost]) FROM [Costed] [C] WHERE [C].[IsPackaging] = 0), 0) / [B].[Units] AS [MaterialCost],
           [B].[LabourHours] * [B].[DirectHour] / [B].[Units] AS [LabourCost],
           [B].[OverheadHours] * [B].[OverheadHour] / [B].[Units] AS [OverheadCost],
           ISNULL((SELECT SUM([C].[Cost]) FROM [Costed] [C] WHERE [C].[IsPackaging] = 1), 0) / [B].[Units] AS [PackagingCost],
           CAST(0 AS FLOAT) AS [ExternalCost]
    FROM [Batch] [B]
    WHERE [B].[Units] > 0
      AND (@ShowZeroCosts = 1 OR ISNULL((SELECT SUM([C].[Cost]) FROM [Costed] [C]), 0) + [B].[LabourHours] * [B].[DirectHour] + [B].[OverheadHours] * [B].[OverheadHour] > 0)
GO
-- The theoretical unit costs of a product made by a bill of materials (SELECT * FROM dbo.GetBOMProducts(BOMID, date,
-- 1, 1) in clsMFG_CostUpdate): one row for the BOM's product. Material: every component at the foot of the BOM's tree
-- at its cost on the date, times the quantities down its branch. With @IncludeRouting 1 labour and overhead come from
-- the operations of the BOM's default routing: set-up hours spread over the routing's batch size plus fabrication
-- hours, at the direct and overhead hourly rates of each operation's work centre; operations at an offsite work
-- centre give their process unit cost as the external cost instead. @SummaryOnly 1 (the only value its callers pass)
-- gives that one row.
CREATE FUNCTION dbo.GetBOMProducts (@BOMID INT, @CostDate DATETIME, @SummaryOnly INT, @IncludeRouting INT)
RETURNS TABLE
AS
RETURN
    WITH [Tree] ([ID], [ProductID], [Factor], [Depth]) AS (
        SELECT [BP].[ID], [BP].[ProductID], CAST(1 AS FLOAT), 0
        FROM [MFG_BOMProcess] [BP]
        WHERE [BP].[BOMID] = @BOMID AND [BP].[ParentID] = 0
        UNION ALL
        SELECT [C].[ID], [C].[ProductID], [T].[Factor] * [C].[Quantity], [T].[Depth] + 1
        FROM [Tree] [T]
        INNER JOIN [MFG_BOMProcess] [C] ON [C].[ParentID] = [T].[ID] AND [C].[BOMID] = @BOMID AND [C].[ID] <> [T].[ID]
        WHERE [T].[Depth] < 20
    ),
    [Operations] ([Hours], [DirectHour], [OverheadHour], [Offsite], [ProcessUnitCost]) AS (
        SELECT [O].[SetupHours] / CASE WHEN [R].[BatchSize] > 0 THEN [R].[BatchSize] ELSE 1 END + [O].[FabricationHours],
               [WC].[DirectHour], [WC].[OverheadHour], [WC].[Offsite], [O].[ProcessUnitCost]
        FROM [MFG_RoutingDetail] [R]
        INNER JOIN [MFG_RoutingOperation] [O] ON [O].[RoutingDetailID] = [R].[ID]
        INNER JOIN [MFG_WorkCentre] [WC] ON [WC].[ID] = [O].[WorkCentreID]
        WHERE [R].[BOMID] = @BOMID AND [R].[DefaultEntry] = 1 AND [R].[Active] = 1 AND @IncludeRouting = 1
    )
    SELECT [B].[ProductID],
           ISNULL((SELECT SUM([T].[Factor] * dbo.GetProductCost([T].[ProductID], @CostDate)) FROM [Tree] [T]
                   WHERE [T].[Depth] > 0 AND NOT EXISTS (SELECT 1 FROM [MFG_BOMProcess] [K] WHERE [K].[ParentID] = [T].[ID] AND [K].[BOMID] = @BOMID AND [K].[ID] <> [T].[ID])), 0) AS [MaterialCost],
           ISNULL((SELECT SUM([O].[Hours] * [O].[DirectHour]) FROM [Operations] [O] WHERE [O].[Offsite] = 0), 0) AS [LabourCost],
           ISNULL((SELECT SUM([O].[Hours] * [O].[OverheadHour]) FROM [Operations] [O] WHERE [O].[Offsite] = 0), 0) AS [OverheadCost],
           ISNULL((SELECT SUM([O].[ProcessUnitCost]) FROM [Operations] [O] WHERE [O].[Offsite] <> 0), 0) AS [ExternalCost]
    FROM [MFG_BOM] [B]
    WHERE [B].[ID] = @BOMID AND @SummaryOnly = 1
GO
-- Stored statement grdStockPutawayBatchBin (clsPutAwayBatchBin.GetPutAwayBatchBins): the batches and bins of a put-away
-- (%PutAwayID%), every column Populate_WMS_PutAwayBatchBin reads, with the product and bin the grid shows (%LangID%).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('grdStockPutawayBatchBin',
    'SELECT PBB.[ID], PBB.[PutAwayID], PBB.[PrincipalID], PBB.[ProductID], Product.[Code] AS [ProductCode],
        CASE WHEN Product_ML.[ID] IS NULL THEN Product.[LongDescription] ELSE Product_ML.[LongDescription] END AS [ProductDescription],
        PBB.[SerialBatch], PBB.[GradeID], PBB.[UseByDate], PBB.[MfgDate], PBB.[StockQty], PBB.[PickedQty],
        PBB.[BinLocationID], BIN.[Code] AS [BinLocationCode], PBB.[UOMID], PBB.[PackageID], PBB.[MixName], PBB.[IssueNo]
    FROM [WMS_PutAwayBatchBin] PBB
    LEFT JOIN [Product] ON Product.[ID] = PBB.[ProductID]
    LEFT JOIN [Product_ML] ON (Product_ML.[ProductID] = Product.[ID] AND Product_ML.[LanguageID] = %LangID%)
    LEFT JOIN [WMS_BinLocation] BIN ON BIN.[ID] = PBB.[BinLocationID]
    WHERE PBB.[PutAwayID] = %PutAwayID%',
    'PBB.[ID]', 0, 0, 0, 0, 0, 'The batches and bins of one put-away', 'Put-away batches')
GO
-- Stored statement grdPlanBatchCards (clsMasterBatchPlanning.LoadSchedulesToGrid, LoadMasterBatchScheduleToGrid): the shift
-- schedules of batch cards, each with its card, product, work centre, shift and unit; %WhereClause% names the cards by BatchCardID.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('grdPlanBatchCards',
    'SELECT * FROM (SELECT BCP.[ID], BCP.[BatchCardID], BC.[BatchNumber], BC.[ProductID], Product.[Code] AS [ProductCode],
        Product.[LongDescription] AS [ProductDescription], BCP.[WorkCentreID], WC.[Code] AS [WorkCentreCode], BCP.[ShiftID],
        Shift.[Code] AS [ShiftCode], BCP.[ShiftStartDate], BCP.[BatchDateTime], BCP.[DurationHours], BCP.[Quantity], BCP.[UOMID],
        UOM.[Code] AS [UOMCode]
    FROM [FML_BatchCardPlan] BCP
    LEFT JOIN [FML_BatchCard] BC ON BC.[ID] = BCP.[BatchCardID]
    LEFT JOIN [Product] ON Product.[ID] = BC.[ProductID]
    LEFT JOIN [MFG_WorkCentre] WC ON WC.[ID] = BCP.[WorkCentreID]
    LEFT JOIN [Shift] ON Shift.[ID] = BCP.[ShiftID]
    LEFT JOIN [Param] UOM ON UOM.[ID] = BCP.[UOMID]) AS [PlanBatchCards] %WhereClause%',
    '[BatchDateTime], [BatchNumber]', 0, 0, 0, 0, 0, 'The shift schedules of the batch cards that %WhereClause% names', 'Batch card schedules')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth])
VALUES ('grdPlanBatchCards', 'ID', '', '', 0, 0),
       ('grdPlanBatchCards', 'BatchNumber', 'Batch', '', 1, 80),
       ('grdPlanBatchCards', 'ProductCode', 'Product', '', 2, 90),
       ('grdPlanBatchCards', 'ProductDescription', 'Description', '', 3, 180),
       ('grdPlanBatchCards', 'WorkCentreCode', 'Work centre', '', 4, 80),
       ('grdPlanBatchCards', 'ShiftCode', 'Shift', '', 5, 60),
       ('grdPlanBatchCards', 'BatchDateTime', 'Start', 'g', 6, 120),
       ('grdPlanBatchCards', 'DurationHours', 'Hours', 'N2', 7, 60),
       ('grdPlanBatchCards', 'Quantity', 'Quantity', 'N2', 8, 80),
       ('grdPlanBatchCards', 'UOMCode', 'Unit', '', 9, 50)
GO
-- ==== Orders and POS: tables, functions, procedures and stored statements ====
-- (issue 17 writes here)
-- Senders and receivers' names, contacts and notes by language (shared with transport).
CREATE TABLE [SenderReceiver_ML] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [LanguageID] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [ContactPerson] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [UserDef3] NVARCHAR(255) NULL,
    [UserDef4] NVARCHAR(255) NULL
)
GO
-- Sales order bulk slips: the codes (@UseCode 1) or descriptions of a slip's delivery runs in one line, joined with ', '.
CREATE FUNCTION [dbo].[ConcatSalesBulkDelivRuns] (@SalesOrderBulkSlipID INT, @UseCode INT)
RETURNS NVARCHAR(MAX)
AS
BEGIN
    DECLARE @Runs NVARCHAR(MAX)
    SELECT @Runs = COALESCE(@Runs + ', ', '') + CASE WHEN @UseCode = 1 THEN ISNULL(DeliveryRun.Code, '') ELSE ISNULL(DeliveryRun.Description, '') END
    FROM SalesOrderBulkSlipDelivRun
    INNER JOIN DeliveryRun ON DeliveryRun.ID = SalesOrderBulkSlipDelivRun.DeliveryRunID
    WHERE SalesOrderBulkSlipDelivRun.SalesOrderBulkSlipID = @SalesOrderBulkSlipID
    RETURN ISNULL(@Runs, '')
END
GO
-- Products (shared with warehouse): a product's shelf life in days, its ShelfLifeInterval counted in the INTERVAL row's unit
-- (NumField1 an EnumIntervalType: day 1, week 7, month 30, year 365 days); 0 when it has none.
-- Sales orders: prices each line of an order again from its quantity (shipped with @UseShippedQty 1, else ordered), unit price,
-- discount and tax rate, as clsSalesOrder.CalculateOrderLine does, and sums the lines and extra charges into the order's totals.
CREATE PROCEDURE [dbo].[PDA_UpdateSalesOrderPriceDetails] @SalesOrderID INT, @UseShippedQty INT = 1
AS
BEGIN
    UPDATE SalesOrderLine
    SET LineExtension = ROUND(CASE WHEN @UseShippedQty = 1 THEN QtyShipped ELSE QtyOrdered END * UnitPrice, 2)
        - ROUND(ROUND(CASE WHEN @UseShippedQty = 1 THEN QtyShipped ELSE QtyOrdered END * UnitPrice, 2) * DiscPercentage / 100, 2),
        DiscountAmount = ROUND(ROUND(CASE WHEN @UseShippedQty = 1 THEN QtyShipped ELSE QtyOrdered END * UnitPrice, 2) * DiscPercentage / 100, 2)
    WHERE SalesOrderID = @SalesOrderID
    UPDATE SalesOrderLine
    SET Tax = ROUND(LineExtension * TaxRate / 100, 2),
        LineTotal = LineExtension + ROUND(LineExtension * TaxRate / 100, 2)
    WHERE SalesOrderID = @SalesOrderID
    UPDATE SalesOrder
    SET SubTotal = ISNULL((SELECT SUM(SalesOrderLine.LineExtension) FROM SalesOrderLine WHERE SalesOrderLine.SalesOrderID = @SalesOrderID), 0),
        TotalExtraCharges = ISNULL((SELECT SUM(SalesOrderExtraCharge.ChargeTotal) FROM SalesOrderExtraCharge WHERE SalesOrderExtraCharge.SalesOrderID = @SalesOrderID), 0),
        Tax = ISNULL((SELECT SUM(SalesOrderLine.Tax) FROM SalesOrderLine WHERE SalesOrderLine.SalesOrderID = @SalesOrderID), 0)
            + ISNULL((SELECT SUM(SalesOrderExtraCharge.Tax) FROM SalesOrderExtraCharge WHERE SalesOrderExtraCharge.SalesOrderID = @SalesOrderID), 0)
    WHERE ID = @SalesOrderID
    UPDATE SalesOrder
    SET TotalAmount = SubTotal + Tax + TotalExtraCharges
    WHERE ID = @SalesOrderID
END
GO
-- Sales orders: a despatched order whose destination is one of the company's warehouses (WMS_Warehouse.SenderReceiverID) gets,
-- once, an in-transit stock-transfer purchase order into that warehouse (PURCHASE_ORDER_TYPE 10, status Entered) that carries its
-- number, SalesOrderID, instructions and notes, from the selling warehouse and for the customer's principal, with a line for each
-- shipped line at its price; the lines are in transit to the receiving warehouse. Credit notes and orders to other destinations get none.
CREATE PROCEDURE [dbo].[CreateReplenishPurchaseOrder] @SalesOrderID INT
AS
BEGIN
    DECLARE @WarehouseID INT
    DECLARE @PrincipalID INT
    DECLARE @PurchaseOrderID INT
    SELECT @WarehouseID = WMS_Warehouse.ID,
        @PrincipalID = ISNULL((SELECT MIN(WMS_Principal.ID) FROM WMS_Principal WHERE WMS_Principal.CustomerID = SalesOrder.CustomerID AND SalesOrder.CustomerID > 0), 0)
    FROM SalesOrder
    INNER JOIN WMS_Warehouse ON WMS_Warehouse.SenderReceiverID = SalesOrder.DestinationID
    WHERE SalesOrder.ID = @SalesOrderID AND SalesOrder.DestinationID > 0 AND SalesOrder.IsCreditNote = 0
    IF @WarehouseID IS NULL RETURN
    IF EXISTS (SELECT ID FROM PurchaseOrder WHERE SalesOrderID = @SalesOrderID) RETURN
    IF NOT EXISTS (SELECT ID FROM SalesOrderLine WHERE SalesOrderID = @SalesOrderID AND QtyShipped > 0) RETURN
    INSERT INTO PurchaseOrder (OrderNo, BackOrderNo, PrincipalID, SupplierSenderReceiverID, WarehouseID, OrderDate, DateWanted, DateCreated,
        LastUpdated, Reference, OrderTypeID, StatusID, SalesOrderID, Instructions, OrderNotes, ExpectedCartons, CurrencyID, BuyExchangeRate, BuyExchangeRateOrig)
    SELECT SalesOrder.OrderNo, SalesOrder.BackOrderNo, @PrincipalID,
        ISNULL((SELECT Seller.SenderReceiverID FROM WMS_Warehouse AS Seller WHERE Seller.ID = SalesOrder.WarehouseID), 0), @WarehouseID,
        GETDATE(), GETDATE(), GETDATE(), GETDATE(), SalesOrder.OrderNo,
        ISNULL((SELECT MIN(ID) FROM Param WHERE Param = 'PURCHASE_ORDER_TYPE' AND NumField1 = 10), 0),
        ISNULL((SELECT MIN(ID) FROM Param WHERE Param = 'PURCHASE_ORDER_STATUS' AND NumField1 = 1), 0),
        SalesOrder.ID, SalesOrder.Instructions, SalesOrder.Notes, SalesOrder.TotalCartons, SalesOrder.CurrencyID, 1, 1
    FROM SalesOrder
    WHERE SalesOrder.ID = @SalesOrderID
    SET @PurchaseOrderID = @@IDENTITY
    INSERT INTO PurchaseOrderLine (PurchaseOrderID, ProductID, ProductUOMID, QtyOrdered, SOHQtyOrdered, QtyBackOrder, UnitCost, OrigUnitCost,
        LocalUnitCost, LineExtendedCost, LocalExtendedCost, TaxID, Tax, LineTotal, SalesOrderID, OriginalDate)
    SELECT @PurchaseOrderID, ProductID, ProductUOMID, QtyShipped, SOHQtyShipped, QtyShipped, UnitPrice, UnitPrice,
        UnitPrice, LineExtension, LineExtension, TaxID, Tax, LineTotal, SalesOrderID, GETDATE()
    FROM SalesOrderLine
    WHERE SalesOrderID = @SalesOrderID AND QtyShipped > 0
    ORDER BY ID
    UPDATE PurchaseOrder
    SET SubTotal = ISNULL((SELECT SUM(LineExtendedCost) FROM PurchaseOrderLine WHERE PurchaseOrderLine.PurchaseOrderID = @PurchaseOrderID), 0),
        Tax = ISNULL((SELECT SUM(PurchaseOrderLine.Tax) FROM PurchaseOrderLine WHERE PurchaseOrderLine.PurchaseOrderID = @PurchaseOrderID), 0),
        TotalAmount = ISNULL((SELECT SUM(LineTotal) FROM PurchaseOrderLine WHERE PurchaseOrderLine.PurchaseOrderID = @PurchaseOrderID), 0)
    WHERE ID = @PurchaseOrderID
    UPDATE PurchaseOrder
    SET LocalSubTotal = SubTotal, LocalTax = Tax, LocalTotalAmount = TotalAmount
    WHERE ID = @PurchaseOrderID
    UPDATE WMS_ProdWH
    SET InTransitQty = InTransitQty + ISNULL((SELECT SUM(PurchaseOrderLine.SOHQtyOrdered) FROM PurchaseOrderLine
                                          WHERE PurchaseOrderLine.PurchaseOrderID = @PurchaseOrderID AND PurchaseOrderLine.ProductID = WMS_ProdWH.ProductID), 0)
    WHERE WMS_ProdWH.WarehouseID = @WarehouseID AND WMS_ProdWH.PrincipalID = @PrincipalID
    AND WMS_ProdWH.ProductID IN (SELECT ProductID FROM PurchaseOrderLine WHERE PurchaseOrderLine.PurchaseOrderID = @PurchaseOrderID)
END
GO
-- POS: the activity log of the tills (POSActivityID an EnumPOSActivityLog), the screens' controls (click functions,
-- functions, grids, images, labels, text boxes, tree lists, each on a POSGroup), products and their groups, parked
-- sales and the terminal groups.
CREATE TABLE [POSActivityLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [POSActivityID] INT NOT NULL DEFAULT 0,
    [TillRegisterID] INT NOT NULL DEFAULT 0,
    [ActivityTime] DATETIME NULL,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [POSClickFunction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [Sequence] INT NOT NULL DEFAULT 0,
    [ClickFunction] NVARCHAR(255) NULL,
    [ApplyToObject] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [POSFunction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSGroupID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [POSGrid] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSGroupID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [SQLStatementName] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [POSImage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSGroupID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [POSLabel] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSGroupID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [POSParkedSalesOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [MachineName] NVARCHAR(255) NULL,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [ParkedDateTime] DATETIME NULL
)
GO
CREATE TABLE [POSProduct] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [SQLFilter] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [POSProductGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSProductID] INT NOT NULL DEFAULT 0,
    [POSGroupID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [POSTerminalGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [POSTextbox] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSGroupID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
CREATE TABLE [POSTreeList] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [POSGroupID] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL
)
GO
-- Postcodes and suburbs, and the pickup/delivery area each suburb falls in (per customer in PostCodeToDeliveryAreaCustomer).
CREATE TABLE [Postcode] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Postcode] NVARCHAR(255) NULL,
    [Suburb] NVARCHAR(255) NULL,
    [State] NVARCHAR(255) NULL,
    [StateID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [CountryID] INT NOT NULL DEFAULT 0,
    [PostcodeTypeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PostCodeToDeliveryArea] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Suburb] NVARCHAR(255) NULL,
    [PostCode] NVARCHAR(255) NULL,
    [PickupDeliveryAreaID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PostCodeToDeliveryAreaCustomer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PostCodeToDeliveryAreaID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [PickupDeliveryAreaID] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL,
    [DateCreated] DATETIME NULL
)
GO
-- Tills, their registrations on a machine, the float counted into a register, and the till's transactions;
-- vouchers (gift cards) with their transactions; loyalty customers and their cards.
CREATE TABLE [Till] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [PrinterID] INT NOT NULL DEFAULT 0,
    [CashDrawerID] INT NOT NULL DEFAULT 0,
    [CashBalance] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CutPaperID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Created] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PettyCashBankAccountID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TillRegister] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TillID] INT NOT NULL DEFAULT 0,
    [MachineName] NVARCHAR(255) NULL,
    [RegisterDateTime] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TillRegisterFloat] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TillRegisterID] INT NOT NULL DEFAULT 0,
    [PaymentMethodID] INT NOT NULL DEFAULT 0,
    [DenominationID] INT NOT NULL DEFAULT 0,
    [IsClosingBalance] INT NOT NULL DEFAULT 0,
    [Quantity] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedBy] INT NOT NULL DEFAULT 0,
    [ApprovedBy] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TillTransaction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TillID] INT NOT NULL DEFAULT 0,
    [TillRegisterID] INT NOT NULL DEFAULT 0,
    [TransactionType] INT NOT NULL DEFAULT 0,
    [TypeID] INT NOT NULL DEFAULT 0,
    [TenderType] INT NOT NULL DEFAULT 0,
    [Amount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TxnDateTime] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [DepositID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [Vouchers] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [VoucherNo] NVARCHAR(255) NULL,
    [VoucherTypeID] INT NOT NULL DEFAULT 0,
    [VoucherValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [IssueDate] DATETIME NULL,
    [ExpiryDate] DATETIME NULL,
    [RemainingValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [VoucherTxn] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [VoucherID] INT NOT NULL DEFAULT 0,
    [TxnType] INT NOT NULL DEFAULT 0,
    [TxnTypeID] INT NOT NULL DEFAULT 0,
    [TxnValue] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TxnDate] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [LoyaltyCustomer] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [FirstName] NVARCHAR(255) NULL,
    [Surname] NVARCHAR(255) NULL,
    [AddressID] INT NOT NULL DEFAULT 0,
    [Points] INT NOT NULL DEFAULT 0,
    [PreferredStaffID] INT NOT NULL DEFAULT 0,
    [TaxExempt] INT NOT NULL DEFAULT 0,
    [Business] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [LoyaltyCustomerCard] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LoyaltyCustomerID] INT NOT NULL DEFAULT 0,
    [Barcode] NVARCHAR(255) NULL,
    [StatusID] INT NOT NULL DEFAULT 0
)
GO
-- Sales quotes and sales order templates: the same columns as SalesOrder, SalesOrderLine and SalesOrderExtraCharge
-- (a quote's SalesOrderID is the order it became).
CREATE TABLE [SalesOrder_Quote] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [OrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [BackOrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderDate] DATETIME NULL,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [ProspectID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [Reference] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerPickupFlag] INT NOT NULL DEFAULT 0,
    [DestinationID] INT NOT NULL DEFAULT 0,
    [DestinationManAddress] INT NOT NULL DEFAULT 0,
    [DestinationName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAddressID] INT NOT NULL DEFAULT 0,
    [DestinationContactName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationTelephoneNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAreaID] INT NOT NULL DEFAULT 0,
    [DeliveryFlag] INT NOT NULL DEFAULT 0,
    [DeliveryDate] DATETIME NULL,
    [DeliveryTimeFrom] DATETIME NULL,
    [DeliveryTimeTo] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [DispatchBinID] INT NOT NULL DEFAULT 0,
    [OperationalStatusID] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderPrinted] INT NOT NULL DEFAULT 0,
    [DespatchDockedPrinted] INT NOT NULL DEFAULT 0,
    [AllowPartialBackorders] INT NOT NULL DEFAULT 0,
    [Operator] NVARCHAR(255) NOT NULL DEFAULT '',
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalSubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalTotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ExciseDutyAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NOT NULL DEFAULT '',
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [ConsignmentReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [TaxExemptFlag] INT NOT NULL DEFAULT 0,
    [TaxExempt] NVARCHAR(255) NOT NULL DEFAULT '',
    [CarrierID] INT NOT NULL DEFAULT 0,
    [IsDirectInvoice] INT NOT NULL DEFAULT 0,
    [IsCreditNote] INT NOT NULL DEFAULT 0,
    [CreditStock] INT NOT NULL DEFAULT 0,
    [CreditInvoiceID] INT NOT NULL DEFAULT 0,
    [CreditReasonID] INT NOT NULL DEFAULT 0,
    [DespatchDate] DATETIME NULL,
    [InvoiceDate] DATETIME NULL,
    [TaxTypeID] INT NOT NULL DEFAULT 0,
    [DeliveryRequired] INT NOT NULL DEFAULT 0,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [NumField1] INT NOT NULL DEFAULT 0,
    [NumField2] INT NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NOT NULL DEFAULT '',
    [TextField2] NVARCHAR(255) NOT NULL DEFAULT '',
    [TextField3] NVARCHAR(255) NOT NULL DEFAULT '',
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [TransportModeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SalesOrder_Template] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [BackOrderNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderDate] DATETIME NULL,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [CustomerReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [Reference] NVARCHAR(255) NOT NULL DEFAULT '',
    [CustomerPickupFlag] INT NOT NULL DEFAULT 0,
    [DestinationID] INT NOT NULL DEFAULT 0,
    [DestinationManAddress] INT NOT NULL DEFAULT 0,
    [DestinationName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAddressID] INT NOT NULL DEFAULT 0,
    [DestinationContactName] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationTelephoneNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [DestinationAreaID] INT NOT NULL DEFAULT 0,
    [DeliveryFlag] INT NOT NULL DEFAULT 0,
    [DeliveryDate] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [DispatchBinID] INT NOT NULL DEFAULT 0,
    [OperationalStatusID] INT NOT NULL DEFAULT 0,
    [FinancialStatusID] INT NOT NULL DEFAULT 0,
    [Instructions] NVARCHAR(255) NOT NULL DEFAULT '',
    [OrderPrinted] INT NOT NULL DEFAULT 0,
    [DespatchDockedPrinted] INT NOT NULL DEFAULT 0,
    [AllowPartialBackorders] INT NOT NULL DEFAULT 0,
    [Operator] NVARCHAR(255) NOT NULL DEFAULT '',
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExtraCharges] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ExciseDutyAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NOT NULL DEFAULT '',
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [ChargeZoneID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [ConsignmentReference] NVARCHAR(255) NOT NULL DEFAULT '',
    [DateEntered] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [SalesmanID] INT NOT NULL DEFAULT 0,
    [SalesAreaID] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0,
    [TaxExemptFlag] INT NOT NULL DEFAULT 0,
    [TaxExempt] NVARCHAR(255) NOT NULL DEFAULT '',
    [CarrierID] INT NOT NULL DEFAULT 0,
    [IsDirectInvoice] INT NOT NULL DEFAULT 0,
    [IsCreditNote] INT NOT NULL DEFAULT 0,
    [CreditStock] INT NOT NULL DEFAULT 0,
    [CreditInvoiceID] INT NOT NULL DEFAULT 0,
    [CreditReasonID] INT NOT NULL DEFAULT 0,
    [DespatchDate] DATETIME NULL,
    [InvoiceDate] DATETIME NULL,
    [TaxTypeID] INT NOT NULL DEFAULT 0,
    [DeliveryRequired] INT NOT NULL DEFAULT 0,
    [NumField1] INT NOT NULL DEFAULT 0,
    [NumField2] INT NOT NULL DEFAULT 0,
    [TextField1] NVARCHAR(255) NOT NULL DEFAULT '',
    [TextField2] NVARCHAR(255) NOT NULL DEFAULT '',
    [TextField3] NVARCHAR(255) NOT NULL DEFAULT '',
    [FlagField1] INT NOT NULL DEFAULT 0,
    [FlagField2] INT NOT NULL DEFAULT 0,
    [SubcontractorID] INT NOT NULL DEFAULT 0,
    [TransportModeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SalesOrderLine_Quote] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [LineTypeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BackOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineCompleted] INT NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LocalUnitPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [ExciseID] INT NOT NULL DEFAULT 0,
    [ExciseUnit] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExciseRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineExtension] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LocalLineExtension] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NOT NULL DEFAULT '',
    [Tint] NVARCHAR(255) NOT NULL DEFAULT '',
    [InvoiceLineID] INT NOT NULL DEFAULT 0,
    [ConsolidPickingSlipID] INT NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscPercentage] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscountAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DespatchDate] DATETIME NULL,
    [ManualPrice] INT NOT NULL DEFAULT 0,
    [CataloguePrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NOT NULL DEFAULT '',
    [PromotionPriceID] INT NOT NULL DEFAULT 0,
    [KiloPriced] INT NOT NULL DEFAULT 0,
    [TotalWeightEntered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PricingEffectiveID] INT NOT NULL DEFAULT 0,
    [OnCostFreight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalWeight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalVolume] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPriceDiscPerc] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SystemPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ManualCost] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SalesOrderLine_Template] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [LineNumber] NVARCHAR(255) NOT NULL DEFAULT '',
    [LineTypeID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [BackOrderQty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineCompleted] INT NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [ExciseID] INT NOT NULL DEFAULT 0,
    [ExciseUnit] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ExciseRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineExtension] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NOT NULL DEFAULT '',
    [Tint] NVARCHAR(255) NOT NULL DEFAULT '',
    [InvoiceLineID] INT NOT NULL DEFAULT 0,
    [ConsolidPickingSlipID] INT NOT NULL DEFAULT 0,
    [SOHQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscPercentage] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DiscountAmount] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [DespatchDate] DATETIME NULL,
    [ManualPrice] INT NOT NULL DEFAULT 0,
    [CataloguePrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPriceInclTax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NOT NULL DEFAULT '',
    [PromotionPriceID] INT NOT NULL DEFAULT 0,
    [KiloPriced] INT NOT NULL DEFAULT 0,
    [TotalWeightEntered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PricingEffectiveID] INT NOT NULL DEFAULT 0,
    [OnCostFreight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalWeight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TotalVolume] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ManualCost] INT NOT NULL DEFAULT 0,
    [SystemPrice] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PromoDiscValue] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [UnitPriceDiscPerc] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SalesOrderExtraCharge_Quote] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargeTaxID] INT NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LocalChargeTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscPercent] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscAmount] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SalesOrderExtraCharge_Template] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargeTaxID] INT NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscPercent] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OnCostTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ManualOverride] INT NOT NULL DEFAULT 0
)
GO
-- Sales orders: the audit of a line's price, quantity, unit and discount changes, and the bulk pick slips with
-- their delivery runs.
CREATE TABLE [SalesOrderLineAudit] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OrderLineID] INT NOT NULL DEFAULT 0,
    [DateChange] DATETIME NULL,
    [PreviousPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [NewPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PreviousOrdered] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [OrderedQty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PrevUOMID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [PrevDiscountPrec] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscountPerc] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SalesOrderBulkSlip] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SlipNumber] NVARCHAR(255) NULL,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [DateWanted] DATETIME NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [PrintNumber] INT NOT NULL DEFAULT 0,
    [PrintNeededFlag] INT NOT NULL DEFAULT 0,
    [ManifestCounter] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SalesOrderBulkSlipDelivRun] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesOrderBulkSlipID] INT NOT NULL DEFAULT 0,
    [DeliveryRunID] INT NOT NULL DEFAULT 0
)
GO
-- A stock order line's received batches (shared with warehouse): a despatch docket takes a batch's receipt reference from
-- the stock order that received it.
CREATE TABLE [StockOrderBatch] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [StockOrderLineID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0
)
GO
-- Customer orders: bulk pick slips, the log of changed fields, and the shipment details (packages) of an order
-- (ReferenceTypeID, ReferenceID) with their labels.
CREATE TABLE [CustomerOrderBulkSlip] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SlipNumber] NVARCHAR(255) NULL,
    [OrderDate] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [DateRequired] DATETIME NULL,
    [DateCreated] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [AssignedToID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0,
    [PrintNeededFlag] INT NOT NULL DEFAULT 0,
    [ManifestCounter] INT NOT NULL DEFAULT 0,
    [PrintAscendingFlag] INT NOT NULL DEFAULT 0,
    [LabelsVerifiedFlag] INT NOT NULL DEFAULT 0,
    [LabelsVerifiedByUserID] INT NOT NULL DEFAULT 0,
    [LabelsVerifiedDateTime] DATETIME NULL
)
GO
CREATE TABLE [CustomerOrderChangeLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [ChangedFieldID] INT NOT NULL DEFAULT 0,
    [ValueBefore] NVARCHAR(255) NULL,
    [ValueAfter] NVARCHAR(255) NULL,
    [ReasonID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [DateUpdated] DATETIME NULL,
    [DateSent] DATETIME NULL
)
GO
CREATE TABLE [OrderShipmentDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [PackageWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalWeight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Length] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Width] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Height] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Volume] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [OrderShipmentDetailLabel] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [OrderShipmentDetailID] INT NOT NULL DEFAULT 0,
    [ItemNo] INT NOT NULL DEFAULT 0,
    [Barcode] NVARCHAR(255) NULL,
    [BarcodeFormatEnum] INT NOT NULL DEFAULT 0
)
GO
-- Purchase orders: the instructions printed on them, shipping details, landed cost details and their templates,
-- cost updates with their charges, and the packages received.
CREATE TABLE [PurchaseOrderInstruction] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Sorting] INT NOT NULL DEFAULT 0,
    [IsDefault] INT NOT NULL DEFAULT 0,
    [IsAutoPrint] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PrintPosition] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [CreatedBy] INT NOT NULL DEFAULT 0,
    [CreateDate] DATETIME NULL,
    [Instruction] NVARCHAR(MAX) NULL,
    [UpdatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [PurchaseOrderShippingDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ShipmentID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [VesselName] NVARCHAR(255) NULL,
    [DespatchDate] DATETIME NULL,
    [DespatchPortID] INT NOT NULL DEFAULT 0,
    [ArrivalPortID] INT NOT NULL DEFAULT 0,
    [ETADate] DATETIME NULL,
    [ArrivalDate] DATETIME NULL,
    [BillOfLadingNumber] NVARCHAR(255) NULL,
    [BillOfLadingDate] DATETIME NULL,
    [CopyDocsReceived] DATETIME NULL,
    [OriginalDocsReceived] DATETIME NULL,
    [PassedOnDate] DATETIME NULL,
    [PassedOnNote] NVARCHAR(MAX) NULL,
    [CustomerDeliveryDate] DATETIME NULL,
    [EnteredDate] DATETIME NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseOrderCostDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderLineID] INT NOT NULL DEFAULT 0,
    [PurchaseCostID] INT NOT NULL DEFAULT 0,
    [PurchaseCostMethodID] INT NOT NULL DEFAULT 0,
    [CostMethodENum] INT NOT NULL DEFAULT 0,
    [CostLevel] INT NOT NULL DEFAULT 0,
    [CostBasis] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate1IsPercent] INT NOT NULL DEFAULT 0,
    [Rate2Multiply] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate3Divide] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CostResult] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseOrderCostDetailTemplate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [IncotermID] INT NOT NULL DEFAULT 0,
    [PurchaseCostID] INT NOT NULL DEFAULT 0,
    [Rate1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate1IsPercent] INT NOT NULL DEFAULT 0,
    [Rate2Multiply] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Rate3Divide] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [OrderTypeID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseOrderCostUpdate] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UpdateNo] NVARCHAR(255) NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseOrderCostUpdateExtraCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderCostUpdateID] INT NOT NULL DEFAULT 0,
    [CreditorInvoiceID] INT NOT NULL DEFAULT 0,
    [ExtraChargeID] INT NOT NULL DEFAULT 0,
    [ChargeAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ApportionMethodID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseOrderCostUpdateLineExtraCharge] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderCostUpdateID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderLineID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [ProductCost] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ExtraChargeID] INT NOT NULL DEFAULT 0,
    [ManualOverrideFlag] INT NOT NULL DEFAULT 0,
    [ProductCostPerc] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseOrderPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0
)
GO
-- Purchase credits: packages, lines, each line's batches and the extra charges.
CREATE TABLE [PurchaseCreditPackage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseCreditID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [CreatedAfterDespatch] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseCreditLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LineNumber] NVARCHAR(255) NULL,
    [PurchaseCreditID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [PurchaseCategoryID] INT NOT NULL DEFAULT 0,
    [QtyCredited] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SOHQtyCredited] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [QtyDespatched] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SOHQtyDespatched] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UnitCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineExtendedCost] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [LineTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [TaxID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL,
    [ManualPrice] INT NOT NULL DEFAULT 0,
    [ProductDesc] NVARCHAR(255) NULL
)
GO
CREATE TABLE [PurchaseCreditBatchDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseCreditID] INT NOT NULL DEFAULT 0,
    [PurchaseCreditLineID] INT NOT NULL DEFAULT 0,
    [QtyCredited] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SOHQtyCredited] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [QtyDespatched] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SOHQtyDespatched] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ProdWHBatchBinID] INT NOT NULL DEFAULT 0,
    [SerialBatchID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(255) NULL
)
GO
CREATE TABLE [PurchaseCreditExtraCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseCreditID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargePriority] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTaxID] INT NOT NULL DEFAULT 0,
    [TaxRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Tax] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeTotal] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Comment] NVARCHAR(255) NULL,
    [ManualOverride] INT NOT NULL DEFAULT 0,
    [ChargeUOMID] INT NOT NULL DEFAULT 0,
    [ChargeRate] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0
)
GO
-- Purchase requests turned into purchase orders: the run and the request lines it took.
CREATE TABLE [PurchaseRequestToOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RequestToOrderNo] NVARCHAR(255) NULL,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [RequestTypeID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ProductTypeID] INT NOT NULL DEFAULT 0,
    [ReportGroupID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PurchaseRequestToOrderLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [RequestToOrderID] INT NOT NULL DEFAULT 0,
    [PurchaseRequestLineID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [PurchaseUOMID] INT NOT NULL DEFAULT 0,
    [CostPrice] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- Sales forecast offsets by period, daily sales totals, and the minimum sales order of a customer (group) and
-- product (group).
CREATE TABLE [SalesForecastOffset] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PeriodID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [ForecastOffsetQty] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DailySales] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SalesDate] DATETIME NULL,
    [CashAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [CreditAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [ChequeAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EftposAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [AccountInvoices] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [AccountPayments] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalInvoices] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalGST] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalExcise] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [GLPeriodID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WMS_MinSalesOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerGroupID] INT NOT NULL DEFAULT 0,
    [CustomerID] INT NOT NULL DEFAULT 0,
    [ProductGroupID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [Quantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Multiple] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Value] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [EffectiveFrom] DATETIME NULL,
    [EffectiveTo] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
-- The server queue: documents (ReferenceTypeEnum an eServerQueueReferenceType) whose processing clsServerQueue runs.
CREATE TABLE [ServerQueue] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeEnum] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [UserID] INT NOT NULL DEFAULT 0,
    [LogWhen] DATETIME NULL,
    [ActionEnum] INT NOT NULL DEFAULT 0,
    [CurrentlyProcessing] INT NOT NULL DEFAULT 0,
    [NumberAttempts] INT NOT NULL DEFAULT 0,
    [SuspendedFlag] INT NOT NULL DEFAULT 0,
    [LastError] NVARCHAR(255) NULL,
    [PrinterAreaID] INT NOT NULL DEFAULT 0
)
GO
-- Work a handheld leaves for the server queue (clsServerQueue), one set a queued document, removed once processed: a customer
-- order's pick (header, scanned batches with their bins, charges, shipments and traced-out serials), a stock order's receipt
-- (header, batches, charges), a bulk pick slip's pick (header and batches), a manifest's label check, and a purchase order's
-- receipt (header, with OrderNo set for an order made on the handheld, and its scanned bin lines, PurchaseOrderLineID 0 for a
-- product the order did not have); and the customer orders whose pick a handheld must take again.
CREATE TABLE [ServerCustomerOrderPick] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [DispatchBinID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [LogWhen] DATETIME NULL
)
GO
CREATE TABLE [ServerCustomerOrderPickBatches] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [CustomerOrderLineID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [StockBinLocationID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [QtyPicked] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PickedFlag] INT NOT NULL DEFAULT 0,
    [ScannedFlag] INT NOT NULL DEFAULT 0,
    [CreateSerial] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerCustomerOrderPickCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] INT NOT NULL DEFAULT 0,
    [ChargeAccountID] INT NOT NULL DEFAULT 0,
    [CalculateAccountID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerCustomerOrderPickShipment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [PackageTypeID] INT NOT NULL DEFAULT 0,
    [Qty] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Weight] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [ServerCustomerOrderPickTraceOut] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [CustomerOrderLineID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [AuthorisedUserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerStockOrderReceipt] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [IsNew] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NULL,
    [DeliveryDocketNo] NVARCHAR(255) NULL,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerStockOrderReceiptBatches] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [StockOrderLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [QtyOrdered] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [SOHQtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ScannedFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerStockOrderReceiptCharges] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [StockOrderID] INT NOT NULL DEFAULT 0,
    [ChargeID] INT NOT NULL DEFAULT 0,
    [ChargeQuantity] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerCustomerOrderBulkPick] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BulkPickSlipID] INT NOT NULL DEFAULT 0,
    [DispatchBinID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerCustomerOrderBulkPickBatches] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BulkPickSlipID] INT NOT NULL DEFAULT 0,
    [CNItemLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [ProductUOMID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NULL,
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [StockBinLocationID] INT NOT NULL DEFAULT 0,
    [DestinationID] INT NOT NULL DEFAULT 0,
    [PackageID] INT NOT NULL DEFAULT 0,
    [QtyPicked] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] DECIMAL(18,6) NOT NULL DEFAULT 0,
    [PickedFlag] INT NOT NULL DEFAULT 0,
    [CrossDockFlag] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerLabelVerification] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [BulkSlipID] INT NOT NULL DEFAULT 0,
    [ManifestID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerPurchaseOrder] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [OrderNo] NVARCHAR(255) NULL,
    [BackOrderNo] NVARCHAR(255) NULL,
    [OrderDate] DATETIME NULL,
    [DateWanted] DATETIME NULL,
    [AllowBackOrderFlag] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [SupplierID] INT NOT NULL DEFAULT 0,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [Reference] NVARCHAR(255) NOT NULL DEFAULT '',
    [DeliveryDocketNo] NVARCHAR(255) NOT NULL DEFAULT '',
    [StatusID] INT NOT NULL DEFAULT 0,
    [ReceiptDate] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [ServerPurchaseOrderBinLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [PurchaseOrderID] INT NOT NULL DEFAULT 0,
    [PurchaseOrderLineID] INT NOT NULL DEFAULT 0,
    [ProductID] INT NOT NULL DEFAULT 0,
    [SerialBatch] NVARCHAR(255) NOT NULL DEFAULT '',
    [UseByDate] DATETIME NULL,
    [MfgDate] DATETIME NULL,
    [GradeID] INT NOT NULL DEFAULT 0,
    [BinLocationID] INT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [QtyReceived] DECIMAL(18,6) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PDA_RepickQueue] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CustomerOrderID] INT NOT NULL DEFAULT 0,
    [WhenLogged] DATETIME NULL
)
GO
-- Server queue: a purchase order made on a handheld, from its principal, warehouse, supplier, reference, user and delivery docket;
-- status Entered, its number and lines follow from the queue.
CREATE PROCEDURE [dbo].[InsertPurchaseOrder] @PrincipalID INT, @WarehouseID INT, @SupplierID INT, @Reference NVARCHAR(255), @UserID INT, @DeliveryDocketNo NVARCHAR(255)
AS
BEGIN
    INSERT INTO PurchaseOrder (PrincipalID, WarehouseID, SupplierID, Reference, DeliveryDocketNo, EnteredByID, LastUpdatedByID, OrderDate, DateCreated, LastUpdated, StatusID, BuyExchangeRate, BuyExchangeRateOrig)
    VALUES (@PrincipalID, @WarehouseID, @SupplierID, ISNULL(@Reference, ''), ISNULL(@DeliveryDocketNo, ''), @UserID, @UserID, GETDATE(), GETDATE(), GETDATE(),
        ISNULL((SELECT MIN(ID) FROM Param WHERE Param = 'PURCHASE_ORDER_STATUS' AND NumField1 = 1), 0), 1, 1)
END
GO
-- Server queue: a scanned bin line of a purchase order's receipt. With @PurchaseOrderLineID 0 the product gets a new line on the
-- order (in the product's unit @UOMID, ordered as received); the line takes the received quantity, in stock units too, and a
-- batch detail for the serial or batch, grade, use-by date and bin (no package: the caller passes @PackageID 0), its quantity held as scanned (PDAQtyReceived) when the
-- receipt is the whole order (@IsReceiptAll 1), else received.
CREATE PROCEDURE [dbo].[SavePurchaseOrderBinLine] @PurchaseOrderID INT, @PurchaseOrderLineID INT, @ProductID INT, @SerialBatch NVARCHAR(255),
    @QtyReceived DECIMAL(18,6), @UOMID INT, @GradeID INT, @UseByDate DATETIME, @BinLocationID INT, @PackageID INT = 0, @IsReceiptAll INT = 0
AS
BEGIN
    DECLARE @LineID INT
    DECLARE @ProductUOMID INT
    DECLARE @ConversionQty DECIMAL(18,6)
    SET @LineID = @PurchaseOrderLineID
    SELECT @ProductUOMID = ID, @ConversionQty = ConversionQty FROM ProdAltUOM WHERE ProductID = @ProductID AND (UOMID = @UOMID OR ID = @UOMID)
    IF @ProductUOMID IS NULL SET @ProductUOMID = @UOMID
    IF @ConversionQty IS NULL OR @ConversionQty = 0 SET @ConversionQty = 1
    IF @LineID <= 0
    BEGIN
        INSERT INTO PurchaseOrderLine (PurchaseOrderID, ProductID, ProductUOMID, QtyOrdered, SOHQtyOrdered, OriginalDate,
            LineNumber)
        VALUES (@PurchaseOrderID, @ProductID, @ProductUOMID, @QtyReceived, @QtyReceived * @ConversionQty, GETDATE(),
            CAST(ISNULL((SELECT COUNT(ID) FROM PurchaseOrderLine WHERE PurchaseOrderID = @PurchaseOrderID), 0) + 1 AS NVARCHAR(50)))
        SET @LineID = @@IDENTITY
    END
    UPDATE PurchaseOrderLine
    SET QtyReceived = QtyReceived + @QtyReceived, SOHQtyReceived = SOHQtyReceived + @QtyReceived * @ConversionQty
    WHERE ID = @LineID
    INSERT INTO PurchaseOrderBatchDetail (PurchaseOrderID, PurchaseOrderLineID, SerialBatch, UseByDate, GradeID, BinLocationID,
        QtyOrdered, SOHQtyOrdered, QtyReceived, SOHQtyReceived, PDAQtyReceived)
    VALUES (@PurchaseOrderID, @LineID, ISNULL(@SerialBatch, ''), @UseByDate, @GradeID, @BinLocationID, @QtyReceived, @QtyReceived * @ConversionQty,
        CASE WHEN @IsReceiptAll = 1 THEN 0 ELSE @QtyReceived END, CASE WHEN @IsReceiptAll = 1 THEN 0 ELSE @QtyReceived * @ConversionQty END,
        CASE WHEN @IsReceiptAll = 1 THEN @QtyReceived ELSE 0 END)
END
GO
-- Server queue, customer orders: before the queue saves an order's pick again, the order's commitment (its lines' stock
-- quantities, in the warehouse) and its reservations (what its batch details ship, on the bins they point at) come off the stock.
CREATE PROCEDURE [dbo].[RollbackCustOrder] @CustomerOrderID INT
AS
BEGIN
    UPDATE WMS_ProdWH SET CommittedQty = CommittedQty - Lines.SOHQuantity
    FROM WMS_ProdWH
    INNER JOIN (SELECT SUM(CustomerOrderLine.SOHQuantity) AS SOHQuantity, CustomerOrderLine.ProductID, CustomerOrder.WarehouseID, CustomerOrder.PrincipalID
        FROM CustomerOrderLine INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID
        WHERE CustomerOrder.ID = @CustomerOrderID
        GROUP BY CustomerOrderLine.ProductID, CustomerOrder.WarehouseID, CustomerOrder.PrincipalID) AS Lines
    ON Lines.ProductID = WMS_ProdWH.ProductID AND Lines.WarehouseID = WMS_ProdWH.WarehouseID AND Lines.PrincipalID = WMS_ProdWH.PrincipalID
    UPDATE WMS_ProdWHBatchBin SET ReservedQty = ReservedQty - Details.SOHQuantity
    FROM WMS_ProdWHBatchBin
    INNER JOIN (SELECT SUM(SOHQtyShipped) AS SOHQuantity, ProdWHBatchBinID FROM CustomerOrderBatchDetail
        WHERE CustomerOrderID = @CustomerOrderID AND ProdWHBatchBinID > 0 GROUP BY ProdWHBatchBinID) AS Details
    ON Details.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID
    WHERE WMS_ProdWHBatchBin.BinLocationID <> -99
END
GO
-- Server queue, customer orders: each line's stock quantity becomes the larger of ordered and shipped in stock units (its unit's
-- ConversionQty), and the order's lines are committed again against the product of the principal in the warehouse.
CREATE PROCEDURE [dbo].[UpdateCustOrdCommitments] @CustomerOrderID INT
AS
BEGIN
    UPDATE CustomerOrderLine SET SOHQuantity = (CASE WHEN QtyShipped > QtyOrdered THEN QtyShipped ELSE QtyOrdered END)
        * ISNULL((SELECT NULLIF(ProdAltUOM.ConversionQty, 0) FROM ProdAltUOM WHERE ProdAltUOM.ID = CustomerOrderLine.ProductUOMID), 1)
    WHERE CustomerOrderID = @CustomerOrderID
    UPDATE WMS_ProdWH SET CommittedQty = CommittedQty + Lines.SOHQuantity
    FROM WMS_ProdWH
    INNER JOIN (SELECT SUM(CustomerOrderLine.SOHQuantity) AS SOHQuantity, CustomerOrderLine.ProductID, CustomerOrder.WarehouseID, CustomerOrder.PrincipalID
        FROM CustomerOrderLine INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID
        WHERE CustomerOrder.ID = @CustomerOrderID
        GROUP BY CustomerOrderLine.ProductID, CustomerOrder.WarehouseID, CustomerOrder.PrincipalID) AS Lines
    ON Lines.ProductID = WMS_ProdWH.ProductID AND Lines.WarehouseID = WMS_ProdWH.WarehouseID AND Lines.PrincipalID = WMS_ProdWH.PrincipalID
END
GO
-- Server queue, customer orders: a scanned batch of an order line (serial or batch, grade, dates and bin, in the line's unit) is
-- saved as the line's batch detail, on the bin stock it names and in stock units too; an unpicked detail of the same batch and
-- bin is updated, else a new one is made. The line ships what its batch details ship.
CREATE PROCEDURE [dbo].[SaveCustOrdBatchLine] @CustomerOrderID INT, @CustomerOrderLineID INT, @SerialBatch NVARCHAR(255), @QtyOrdered DECIMAL(18,6),
    @QtyShipped DECIMAL(18,6), @QtyPicked DECIMAL(18,6), @PickedFlag INT, @BinLocationID INT, @GradeID INT, @UseByDate DATETIME, @MfgDate DATETIME,
    @PackageID INT, @ScannedFlag INT
AS
BEGIN
    DECLARE @ProductID INT
    DECLARE @ConversionQty DECIMAL(18,6)
    DECLARE @ProdWHBatchBinID INT
    DECLARE @SerialBatchID INT
    SET @SerialBatch = ISNULL(@SerialBatch, '')
    SELECT @ProductID = CustomerOrderLine.ProductID, @ConversionQty = ISNULL(NULLIF(ProdAltUOM.ConversionQty, 0), 1)
    FROM CustomerOrderLine LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID
    WHERE CustomerOrderLine.ID = @CustomerOrderLineID
    SELECT @ProdWHBatchBinID = WMS_ProdWHBatchBin.ID
    FROM WMS_ProdWHBatchBin INNER JOIN CustomerOrder ON CustomerOrder.PrincipalID = WMS_ProdWHBatchBin.PrincipalID AND CustomerOrder.WarehouseID = WMS_ProdWHBatchBin.WarehouseID
    WHERE CustomerOrder.ID = @CustomerOrderID AND WMS_ProdWHBatchBin.ProductID = @ProductID AND WMS_ProdWHBatchBin.BinLocationID = @BinLocationID
    AND WMS_ProdWHBatchBin.Serial_Batch = @SerialBatch AND WMS_ProdWHBatchBin.GradeID = @GradeID
    AND ISNULL(WMS_ProdWHBatchBin.UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(WMS_ProdWHBatchBin.MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01')
    SELECT @SerialBatchID = WMS_ProdWHBatch.ID
    FROM WMS_ProdWHBatch INNER JOIN CustomerOrder ON CustomerOrder.PrincipalID = WMS_ProdWHBatch.PrincipalID AND CustomerOrder.WarehouseID = WMS_ProdWHBatch.WarehouseID
    WHERE CustomerOrder.ID = @CustomerOrderID AND WMS_ProdWHBatch.ProductID = @ProductID AND WMS_ProdWHBatch.Serial_Batch = @SerialBatch AND WMS_ProdWHBatch.GradeID = @GradeID
    AND ISNULL(WMS_ProdWHBatch.UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(WMS_ProdWHBatch.MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01')
    SET @ProdWHBatchBinID = ISNULL(@ProdWHBatchBinID, 0)
    SET @SerialBatchID = ISNULL(@SerialBatchID, 0)
    IF EXISTS (SELECT ID FROM CustomerOrderBatchDetail WHERE CustomerOrderLineID = @CustomerOrderLineID AND QtyShipped = 0 AND QtyPicked = 0
        AND ProdWHBatchBinID = @ProdWHBatchBinID AND SerialBatch = @SerialBatch AND GradeID = @GradeID
        AND ISNULL(UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01'))
        UPDATE CustomerOrderBatchDetail SET QtyOrdered = @QtyOrdered, SOHQtyOrdered = @QtyOrdered * @ConversionQty, QtyShipped = @QtyShipped,
            SOHQtyShipped = @QtyShipped * @ConversionQty, QtyPicked = @QtyPicked, PickedFlag = @PickedFlag, PackageID = @PackageID, ScannedFlag = @ScannedFlag,
            SerialBatchID = @SerialBatchID
        WHERE CustomerOrderLineID = @CustomerOrderLineID AND QtyShipped = 0 AND QtyPicked = 0
        AND ProdWHBatchBinID = @ProdWHBatchBinID AND SerialBatch = @SerialBatch AND GradeID = @GradeID
        AND ISNULL(UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01')
    ELSE
        INSERT INTO CustomerOrderBatchDetail (CustomerOrderID, CustomerOrderLineID, ProductID, ProdWHBatchBinID, SerialBatchID, SerialBatch, UseByDate, MfgDate, GradeID,
            QtyOrdered, QtyPicked, QtyShipped, SOHQtyOrdered, SOHQtyShipped, PackageID, PickedFlag, ScannedFlag)
        VALUES (@CustomerOrderID, @CustomerOrderLineID, @ProductID, @ProdWHBatchBinID, @SerialBatchID, @SerialBatch, @UseByDate, @MfgDate, @GradeID,
            @QtyOrdered, @QtyPicked, @QtyShipped, @QtyOrdered * @ConversionQty, @QtyShipped * @ConversionQty, @PackageID, @PickedFlag, @ScannedFlag)
    UPDATE CustomerOrderLine SET QtyShipped = ISNULL((SELECT SUM(QtyShipped) FROM CustomerOrderBatchDetail WHERE CustomerOrderLineID = @CustomerOrderLineID), 0)
    WHERE ID = @CustomerOrderLineID
END
GO
-- Server queue, customer orders: the picker took a line's batch (in the line's unit) from another bin (@StockBinLocationID) than the
-- one the line names (@BinLocationID): the stock moves there first, with a stock movement out of the one bin and into the other.
CREATE PROCEDURE [dbo].[PickCustOrderkMoveStock] @CustomerOrderLineID INT, @StockBinLocationID INT, @QtyPicked DECIMAL(18,6), @SerialBatch NVARCHAR(255),
    @GradeID INT, @UseByDate DATETIME, @MfgDate DATETIME, @BinLocationID INT, @UserID INT
AS
BEGIN
    DECLARE @CustomerOrderID INT
    DECLARE @PrincipalID INT
    DECLARE @WarehouseID INT
    DECLARE @ProductID INT
    DECLARE @ProductUOMID INT
    DECLARE @SOHQty DECIMAL(18,6)
    SET @SerialBatch = ISNULL(@SerialBatch, '')
    SELECT @CustomerOrderID = CustomerOrder.ID, @PrincipalID = CustomerOrder.PrincipalID, @WarehouseID = CustomerOrder.WarehouseID,
        @ProductID = CustomerOrderLine.ProductID, @ProductUOMID = CustomerOrderLine.ProductUOMID, @SOHQty = @QtyPicked * ISNULL(NULLIF(ProdAltUOM.ConversionQty, 0), 1)
    FROM CustomerOrderLine INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID
    LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID
    WHERE CustomerOrderLine.ID = @CustomerOrderLineID
    INSERT INTO WMS_ProdWHBatchBin (PrincipalID, ProductID, WarehouseID, Serial_Batch, GradeID, UseByDate, MfgDate, BinLocationID, Active, SOHQty, ReservedQty)
    SELECT @PrincipalID, @ProductID, @WarehouseID, @SerialBatch, @GradeID, @UseByDate, @MfgDate, Bins.BinLocationID, 1, 0, 0
    FROM (SELECT @StockBinLocationID AS BinLocationID UNION SELECT @BinLocationID) AS Bins
    WHERE NOT EXISTS (SELECT ID FROM WMS_ProdWHBatchBin WHERE PrincipalID = @PrincipalID AND WarehouseID = @WarehouseID AND ProductID = @ProductID
        AND BinLocationID = Bins.BinLocationID AND Serial_Batch = @SerialBatch AND GradeID = @GradeID
        AND ISNULL(UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01'))
    UPDATE WMS_ProdWHBatchBin SET SOHQty = SOHQty + CASE WHEN BinLocationID = @BinLocationID THEN @SOHQty ELSE -@SOHQty END, LastMovement = GETDATE()
    WHERE PrincipalID = @PrincipalID AND WarehouseID = @WarehouseID AND ProductID = @ProductID AND BinLocationID IN (@StockBinLocationID, @BinLocationID)
    AND Serial_Batch = @SerialBatch AND GradeID = @GradeID
    AND ISNULL(UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01')
    INSERT INTO WMS_StockTransaction (PrincipalID, ProductID, WarehouseID, BinLocationID, Serial_Batch, GradeID, UseByDate, MfgDate, Qty, TransactionQty, UOMID,
        TransactionDate, DocumentDate, TransactionType, ReferenceID, UserID, IsProcessed)
    VALUES (@PrincipalID, @ProductID, @WarehouseID, @StockBinLocationID, @SerialBatch, @GradeID, @UseByDate, @MfgDate, -@SOHQty, -@QtyPicked, @ProductUOMID,
        GETDATE(), GETDATE(), 3, @CustomerOrderID, @UserID, 1)
    INSERT INTO WMS_StockTransaction (PrincipalID, ProductID, WarehouseID, BinLocationID, Serial_Batch, GradeID, UseByDate, MfgDate, Qty, TransactionQty, UOMID,
        TransactionDate, DocumentDate, TransactionType, ReferenceID, UserID, IsProcessed)
    VALUES (@PrincipalID, @ProductID, @WarehouseID, @BinLocationID, @SerialBatch, @GradeID, @UseByDate, @MfgDate, @SOHQty, @QtyPicked, @ProductUOMID,
        GETDATE(), GETDATE(), 3, @CustomerOrderID, @UserID, 1)
END
GO
-- Server queue, customer orders: the order is picked. What its batch details ship goes from their bins to the order's dispatch bin
-- (a stock pick out of the one and into the other; the details then point at the dispatch bin's stock) and is reserved there, and
-- the order and its shipping lines are marked picked by the user; with @UpdateCommitments 1 its commitment is updated too.
CREATE PROCEDURE [dbo].[PickCustOrder] @CustomerOrderID INT, @UserID INT, @UpdateCommitments INT = 0
AS
BEGIN
    DECLARE @DispatchBinID INT
    SELECT @DispatchBinID = DispatchBinID FROM CustomerOrder WHERE ID = @CustomerOrderID
    IF @DispatchBinID > 0
    BEGIN
        INSERT INTO WMS_ProdWHBatchBin (PrincipalID, ProductID, WarehouseID, Serial_Batch, GradeID, UseByDate, MfgDate, BinLocationID, Active, SOHQty, ReservedQty)
        SELECT DISTINCT Bin.PrincipalID, Bin.ProductID, Bin.WarehouseID, Bin.Serial_Batch, Bin.GradeID, Bin.UseByDate, Bin.MfgDate, @DispatchBinID, 1, 0, 0
        FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
        WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID AND CustomerOrderBatchDetail.SOHQtyShipped <> 0 AND Bin.BinLocationID <> @DispatchBinID
        AND NOT EXISTS (SELECT Disp.ID FROM WMS_ProdWHBatchBin AS Disp WHERE Disp.PrincipalID = Bin.PrincipalID AND Disp.WarehouseID = Bin.WarehouseID
            AND Disp.ProductID = Bin.ProductID AND Disp.BinLocationID = @DispatchBinID AND Disp.Serial_Batch = Bin.Serial_Batch AND Disp.GradeID = Bin.GradeID
            AND ISNULL(Disp.UseByDate, '1900-01-01') = ISNULL(Bin.UseByDate, '1900-01-01') AND ISNULL(Disp.MfgDate, '1900-01-01') = ISNULL(Bin.MfgDate, '1900-01-01'))
        INSERT INTO WMS_StockTransaction (PrincipalID, ProductID, WarehouseID, BinLocationID, Serial_Batch, GradeID, UseByDate, MfgDate, Qty, TransactionQty, UOMID,
            TransactionDate, DocumentDate, TransactionType, ReferenceID, ReferenceDetailLineID, PackageID, UserID, IsProcessed)
        SELECT Bin.PrincipalID, Bin.ProductID, Bin.WarehouseID, Bin.BinLocationID, Bin.Serial_Batch, Bin.GradeID, Bin.UseByDate, Bin.MfgDate,
            -CustomerOrderBatchDetail.SOHQtyShipped, -CustomerOrderBatchDetail.QtyShipped, CustomerOrderLine.ProductUOMID, GETDATE(), GETDATE(), 11, @CustomerOrderID,
            CustomerOrderBatchDetail.CustomerOrderLineID, CustomerOrderBatchDetail.PackageID, @UserID, 1
        FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
        INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID
        WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID AND CustomerOrderBatchDetail.SOHQtyShipped <> 0 AND Bin.BinLocationID <> @DispatchBinID
        INSERT INTO WMS_StockTransaction (PrincipalID, ProductID, WarehouseID, BinLocationID, Serial_Batch, GradeID, UseByDate, MfgDate, Qty, TransactionQty, UOMID,
            TransactionDate, DocumentDate, TransactionType, ReferenceID, ReferenceDetailLineID, PackageID, UserID, IsProcessed)
        SELECT Bin.PrincipalID, Bin.ProductID, Bin.WarehouseID, @DispatchBinID, Bin.Serial_Batch, Bin.GradeID, Bin.UseByDate, Bin.MfgDate,
            CustomerOrderBatchDetail.SOHQtyShipped, CustomerOrderBatchDetail.QtyShipped, CustomerOrderLine.ProductUOMID, GETDATE(), GETDATE(), 11, @CustomerOrderID,
            CustomerOrderBatchDetail.CustomerOrderLineID, CustomerOrderBatchDetail.PackageID, @UserID, 1
        FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
        INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID
        WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID AND CustomerOrderBatchDetail.SOHQtyShipped <> 0 AND Bin.BinLocationID <> @DispatchBinID
        UPDATE WMS_ProdWHBatchBin SET SOHQty = WMS_ProdWHBatchBin.SOHQty + Moved.SOHQuantity, LastMovement = GETDATE()
        FROM WMS_ProdWHBatchBin
        INNER JOIN (SELECT SUM(CustomerOrderBatchDetail.SOHQtyShipped) AS SOHQuantity, Bin.PrincipalID, Bin.WarehouseID, Bin.ProductID, Bin.Serial_Batch, Bin.GradeID,
                ISNULL(Bin.UseByDate, '1900-01-01') AS UseByDate, ISNULL(Bin.MfgDate, '1900-01-01') AS MfgDate
            FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
            WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID AND CustomerOrderBatchDetail.SOHQtyShipped <> 0 AND Bin.BinLocationID <> @DispatchBinID
            GROUP BY Bin.PrincipalID, Bin.WarehouseID, Bin.ProductID, Bin.Serial_Batch, Bin.GradeID, ISNULL(Bin.UseByDate, '1900-01-01'), ISNULL(Bin.MfgDate, '1900-01-01')) AS Moved
        ON Moved.PrincipalID = WMS_ProdWHBatchBin.PrincipalID AND Moved.WarehouseID = WMS_ProdWHBatchBin.WarehouseID AND Moved.ProductID = WMS_ProdWHBatchBin.ProductID
        AND Moved.Serial_Batch = WMS_ProdWHBatchBin.Serial_Batch AND Moved.GradeID = WMS_ProdWHBatchBin.GradeID
        AND Moved.UseByDate = ISNULL(WMS_ProdWHBatchBin.UseByDate, '1900-01-01') AND Moved.MfgDate = ISNULL(WMS_ProdWHBatchBin.MfgDate, '1900-01-01')
        WHERE WMS_ProdWHBatchBin.BinLocationID = @DispatchBinID
        UPDATE WMS_ProdWHBatchBin SET SOHQty = WMS_ProdWHBatchBin.SOHQty - Moved.SOHQuantity, LastMovement = GETDATE()
        FROM WMS_ProdWHBatchBin
        INNER JOIN (SELECT SUM(SOHQtyShipped) AS SOHQuantity, ProdWHBatchBinID FROM CustomerOrderBatchDetail
            WHERE CustomerOrderID = @CustomerOrderID AND SOHQtyShipped <> 0 GROUP BY ProdWHBatchBinID) AS Moved
        ON Moved.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID
        WHERE WMS_ProdWHBatchBin.BinLocationID <> @DispatchBinID
        UPDATE CustomerOrderBatchDetail SET ProdWHBatchBinID = Disp.ID
        FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
        INNER JOIN WMS_ProdWHBatchBin AS Disp ON Disp.PrincipalID = Bin.PrincipalID AND Disp.WarehouseID = Bin.WarehouseID AND Disp.ProductID = Bin.ProductID
            AND Disp.Serial_Batch = Bin.Serial_Batch AND Disp.GradeID = Bin.GradeID
            AND ISNULL(Disp.UseByDate, '1900-01-01') = ISNULL(Bin.UseByDate, '1900-01-01') AND ISNULL(Disp.MfgDate, '1900-01-01') = ISNULL(Bin.MfgDate, '1900-01-01')
            AND Disp.BinLocationID = @DispatchBinID
        WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID AND CustomerOrderBatchDetail.SOHQtyShipped <> 0 AND Bin.BinLocationID <> @DispatchBinID
    END
    UPDATE WMS_ProdWHBatchBin SET ReservedQty = ReservedQty + Details.SOHQuantity
    FROM WMS_ProdWHBatchBin
    INNER JOIN (SELECT SUM(SOHQtyShipped) AS SOHQuantity, ProdWHBatchBinID FROM CustomerOrderBatchDetail
        WHERE CustomerOrderID = @CustomerOrderID AND ProdWHBatchBinID > 0 GROUP BY ProdWHBatchBinID) AS Details
    ON Details.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID
    WHERE WMS_ProdWHBatchBin.BinLocationID <> -99
    UPDATE CustomerOrderLine SET PickedByUserID = @UserID WHERE CustomerOrderID = @CustomerOrderID AND QtyShipped <> 0
    UPDATE CustomerOrder SET PickedByUserID = @UserID, WasPicked = 1, LastUserID = @UserID, LastUpdated = GETDATE() WHERE ID = @CustomerOrderID
    IF @UpdateCommitments = 1
        EXEC dbo.UpdateCustOrdCommitments @CustomerOrderID
END
GO
-- Server queue, customer orders: the order is despatched. With @WasPicked 1 its batch details first point at the stock in the
-- order's dispatch bin, where picking put it. Unless @AllowOverDespatch is 1, a bin without the stock refuses the despatch. The
-- commitment and reservations are released, what the details ship leaves the stock (a stock despatch out of each bin, and the
-- bin, warehouse and batch stock on hand), and the order goes to Delivered when it requires delivery, else to Despatched.
CREATE PROCEDURE [dbo].[DespatchCustOrder] @CustomerOrderID INT, @UserID INT, @WasPicked INT = 1, @AllowOverDespatch INT = 0
AS
BEGIN
    DECLARE @DispatchBinID INT
    SELECT @DispatchBinID = DispatchBinID FROM CustomerOrder WHERE ID = @CustomerOrderID
    IF @WasPicked = 1 AND @DispatchBinID > 0
        UPDATE CustomerOrderBatchDetail SET ProdWHBatchBinID = Disp.ID
        FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
        INNER JOIN WMS_ProdWHBatchBin AS Disp ON Disp.PrincipalID = Bin.PrincipalID AND Disp.WarehouseID = Bin.WarehouseID AND Disp.ProductID = Bin.ProductID
            AND Disp.Serial_Batch = Bin.Serial_Batch AND Disp.GradeID = Bin.GradeID
            AND ISNULL(Disp.UseByDate, '1900-01-01') = ISNULL(Bin.UseByDate, '1900-01-01') AND ISNULL(Disp.MfgDate, '1900-01-01') = ISNULL(Bin.MfgDate, '1900-01-01')
            AND Disp.BinLocationID = @DispatchBinID
        WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID AND CustomerOrderBatchDetail.SOHQtyShipped <> 0 AND Bin.BinLocationID <> @DispatchBinID
    IF @AllowOverDespatch = 0 AND EXISTS (SELECT WMS_ProdWHBatchBin.ID FROM WMS_ProdWHBatchBin
        INNER JOIN (SELECT SUM(SOHQtyShipped) AS SOHQuantity, ProdWHBatchBinID FROM CustomerOrderBatchDetail
            WHERE CustomerOrderID = @CustomerOrderID GROUP BY ProdWHBatchBinID) AS Shipped ON Shipped.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID
        WHERE WMS_ProdWHBatchBin.SOHQty < Shipped.SOHQuantity)
    BEGIN
        RAISERROR ('The order cannot be despatched: a bin does not hold the stock it ships.', 16, 1)
        RETURN
    END
    EXEC dbo.RollbackCustOrder @CustomerOrderID
    INSERT INTO WMS_StockTransaction (PrincipalID, ProductID, WarehouseID, BinLocationID, Serial_Batch, GradeID, UseByDate, MfgDate, Qty, TransactionQty, UOMID,
        TransactionDate, DocumentDate, TransactionType, ReferenceID, ReferenceDetailLineID, PackageID, UserID, IsProcessed)
    SELECT Bin.PrincipalID, Bin.ProductID, Bin.WarehouseID, Bin.BinLocationID, Bin.Serial_Batch, Bin.GradeID, Bin.UseByDate, Bin.MfgDate,
        -CustomerOrderBatchDetail.SOHQtyShipped, -CustomerOrderBatchDetail.QtyShipped, CustomerOrderLine.ProductUOMID, GETDATE(), GETDATE(), 2, @CustomerOrderID,
        CustomerOrderBatchDetail.CustomerOrderLineID, CustomerOrderBatchDetail.PackageID, @UserID, 1
    FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
    INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID
    WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID AND CustomerOrderBatchDetail.SOHQtyShipped <> 0
    UPDATE WMS_ProdWHBatchBin SET SOHQty = WMS_ProdWHBatchBin.SOHQty - Shipped.SOHQuantity, LastMovement = GETDATE()
    FROM WMS_ProdWHBatchBin
    INNER JOIN (SELECT SUM(SOHQtyShipped) AS SOHQuantity, ProdWHBatchBinID FROM CustomerOrderBatchDetail
        WHERE CustomerOrderID = @CustomerOrderID GROUP BY ProdWHBatchBinID) AS Shipped ON Shipped.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID
    UPDATE WMS_ProdWH SET SOHQty = WMS_ProdWH.SOHQty - Shipped.SOHQuantity, DateLastMovement = GETDATE()
    FROM WMS_ProdWH
    INNER JOIN (SELECT SUM(CustomerOrderBatchDetail.SOHQtyShipped) AS SOHQuantity, Bin.PrincipalID, Bin.WarehouseID, Bin.ProductID
        FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
        WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID
        GROUP BY Bin.PrincipalID, Bin.WarehouseID, Bin.ProductID) AS Shipped
    ON Shipped.PrincipalID = WMS_ProdWH.PrincipalID AND Shipped.WarehouseID = WMS_ProdWH.WarehouseID AND Shipped.ProductID = WMS_ProdWH.ProductID
    UPDATE WMS_ProdWHBatch SET SOHQty = WMS_ProdWHBatch.SOHQty - Shipped.SOHQuantity
    FROM WMS_ProdWHBatch
    INNER JOIN (SELECT SUM(CustomerOrderBatchDetail.SOHQtyShipped) AS SOHQuantity, Bin.PrincipalID, Bin.WarehouseID, Bin.ProductID, Bin.Serial_Batch, Bin.GradeID,
            ISNULL(Bin.UseByDate, '1900-01-01') AS UseByDate, ISNULL(Bin.MfgDate, '1900-01-01') AS MfgDate
        FROM CustomerOrderBatchDetail INNER JOIN WMS_ProdWHBatchBin AS Bin ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID
        WHERE CustomerOrderBatchDetail.CustomerOrderID = @CustomerOrderID
        GROUP BY Bin.PrincipalID, Bin.WarehouseID, Bin.ProductID, Bin.Serial_Batch, Bin.GradeID, ISNULL(Bin.UseByDate, '1900-01-01'), ISNULL(Bin.MfgDate, '1900-01-01')) AS Shipped
    ON Shipped.PrincipalID = WMS_ProdWHBatch.PrincipalID AND Shipped.WarehouseID = WMS_ProdWHBatch.WarehouseID AND Shipped.ProductID = WMS_ProdWHBatch.ProductID
    AND Shipped.Serial_Batch = WMS_ProdWHBatch.Serial_Batch AND Shipped.GradeID = WMS_ProdWHBatch.GradeID
    AND Shipped.UseByDate = ISNULL(WMS_ProdWHBatch.UseByDate, '1900-01-01') AND Shipped.MfgDate = ISNULL(WMS_ProdWHBatch.MfgDate, '1900-01-01')
    UPDATE CustomerOrder SET OperationalStatusID = ISNULL((SELECT MIN(Param.ID) FROM Param WHERE Param.Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS'
            AND Param.NumField1 = CASE WHEN CustomerOrder.DeliveryRequired = 1 THEN 7 ELSE 6 END), CustomerOrder.OperationalStatusID),
        DespatchDate = GETDATE(), LastUserID = @UserID, LastUpdated = GETDATE()
    WHERE ID = @CustomerOrderID
END
GO
-- Server queue, bulk pick slips: each order on the slip that is not cancelled is rolled back (dbo.RollbackCustOrder).
CREATE PROCEDURE [dbo].[RollbackCustOrderBulkSlip] @BulkPickSlipID INT
AS
BEGIN
    DECLARE @CustomerOrderID INT
    DECLARE csrOrders CURSOR LOCAL FOR
        SELECT ID FROM CustomerOrder WHERE BulkPickSlipID = @BulkPickSlipID
        AND OperationalStatusID NOT IN (SELECT ID FROM Param WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND NumField1 = 8)
    OPEN csrOrders
    FETCH NEXT FROM csrOrders INTO @CustomerOrderID
    WHILE @@FETCH_STATUS = 0
    BEGIN
        EXEC dbo.RollbackCustOrder @CustomerOrderID
        FETCH NEXT FROM csrOrders INTO @CustomerOrderID
    END
    CLOSE csrOrders
    DEALLOCATE csrOrders
END
GO
-- Server queue, bulk pick slips: the commitment of each order on the slip that is not cancelled is updated (dbo.UpdateCustOrdCommitments).
CREATE PROCEDURE [dbo].[UpdateBulkCustOrdCommitments] @BulkPickSlipID INT
AS
BEGIN
    DECLARE @CustomerOrderID INT
    DECLARE csrOrders CURSOR LOCAL FOR
        SELECT ID FROM CustomerOrder WHERE BulkPickSlipID = @BulkPickSlipID
        AND OperationalStatusID NOT IN (SELECT ID FROM Param WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND NumField1 = 8)
    OPEN csrOrders
    FETCH NEXT FROM csrOrders INTO @CustomerOrderID
    WHILE @@FETCH_STATUS = 0
    BEGIN
        EXEC dbo.UpdateCustOrdCommitments @CustomerOrderID
        FETCH NEXT FROM csrOrders INTO @CustomerOrderID
    END
    CLOSE csrOrders
    DEALLOCATE csrOrders
END
GO
-- Server queue, bulk pick slips: each order on the slip that is not cancelled is picked (dbo.PickCustOrder), and the slip is
-- picked by the user and released.
CREATE PROCEDURE [dbo].[PickBulkCustOrder] @BulkPickSlipID INT, @UserID INT
AS
BEGIN
    DECLARE @CustomerOrderID INT
    DECLARE csrOrders CURSOR LOCAL FOR
        SELECT ID FROM CustomerOrder WHERE BulkPickSlipID = @BulkPickSlipID
        AND OperationalStatusID NOT IN (SELECT ID FROM Param WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND NumField1 = 8)
    OPEN csrOrders
    FETCH NEXT FROM csrOrders INTO @CustomerOrderID
    WHILE @@FETCH_STATUS = 0
    BEGIN
        EXEC dbo.PickCustOrder @CustomerOrderID, @UserID, 0
        FETCH NEXT FROM csrOrders INTO @CustomerOrderID
    END
    CLOSE csrOrders
    DEALLOCATE csrOrders
    UPDATE CustomerOrderBulkSlip SET StatusID = ISNULL((SELECT MIN(ID) FROM Param WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND NumField1 = 5), StatusID),
        AssignedToID = 0, LastUserID = @UserID, LastUpdated = GETDATE()
    WHERE ID = @BulkPickSlipID
END
GO
-- Server queue, bulk pick slips: a scanned batch of a product (in the unit @ProductUOMID, from a bin) is shared out over the lines
-- of that product on the slip's orders that are not cancelled (for one destination when @DestinationID is set), first order and
-- line first, each taking what it still lacks in stock units and the last one the rest; each share is a batch detail of its line
-- on the bin stock scanned, and the line ships it (a line no longer backordered lacks nothing further).
CREATE PROCEDURE [dbo].[SaveCustOrdBulkPickBatchLine] @BulkPickSlipID INT, @QtyShipped DECIMAL(18,6), @QtyPicked DECIMAL(18,6), @PickedFlag INT,
    @BinLocationID INT, @ProductID INT, @ProductUOMID INT, @SerialBatch NVARCHAR(255), @GradeID INT, @UseByDate DATETIME, @MfgDate DATETIME,
    @PackageID INT, @DestinationID INT
AS
BEGIN
    DECLARE @ConversionQty DECIMAL(18,6)
    DECLARE @SOHShipped DECIMAL(18,6)
    DECLARE @SOHPicked DECIMAL(18,6)
    DECLARE @ProdWHBatchBinID INT
    DECLARE @SerialBatchID INT
    DECLARE @LineID INT
    DECLARE @OrderID INT
    DECLARE @LineConversionQty DECIMAL(18,6)
    DECLARE @SOHLacking DECIMAL(18,6)
    DECLARE @IsLast INT
    DECLARE @ShareShipped DECIMAL(18,6)
    DECLARE @SharePicked DECIMAL(18,6)
    SET @SerialBatch = ISNULL(@SerialBatch, '')
    SELECT @ConversionQty = NULLIF(ConversionQty, 0) FROM ProdAltUOM WHERE ID = @ProductUOMID
    SET @ConversionQty = ISNULL(@ConversionQty, 1)
    SET @SOHShipped = @QtyShipped * @ConversionQty
    SET @SOHPicked = @QtyPicked * @ConversionQty
    SELECT @ProdWHBatchBinID = WMS_ProdWHBatchBin.ID
    FROM WMS_ProdWHBatchBin INNER JOIN CustomerOrderBulkSlip ON CustomerOrderBulkSlip.PrincipalID = WMS_ProdWHBatchBin.PrincipalID
        AND CustomerOrderBulkSlip.WarehouseID = WMS_ProdWHBatchBin.WarehouseID
    WHERE CustomerOrderBulkSlip.ID = @BulkPickSlipID AND WMS_ProdWHBatchBin.ProductID = @ProductID AND WMS_ProdWHBatchBin.BinLocationID = @BinLocationID
    AND WMS_ProdWHBatchBin.Serial_Batch = @SerialBatch AND WMS_ProdWHBatchBin.GradeID = @GradeID
    AND ISNULL(WMS_ProdWHBatchBin.UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(WMS_ProdWHBatchBin.MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01')
    SELECT @SerialBatchID = WMS_ProdWHBatch.ID
    FROM WMS_ProdWHBatch INNER JOIN CustomerOrderBulkSlip ON CustomerOrderBulkSlip.PrincipalID = WMS_ProdWHBatch.PrincipalID
        AND CustomerOrderBulkSlip.WarehouseID = WMS_ProdWHBatch.WarehouseID
    WHERE CustomerOrderBulkSlip.ID = @BulkPickSlipID AND WMS_ProdWHBatch.ProductID = @ProductID AND WMS_ProdWHBatch.Serial_Batch = @SerialBatch
    AND WMS_ProdWHBatch.GradeID = @GradeID
    AND ISNULL(WMS_ProdWHBatch.UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(WMS_ProdWHBatch.MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01')
    SET @ProdWHBatchBinID = ISNULL(@ProdWHBatchBinID, 0)
    SET @SerialBatchID = ISNULL(@SerialBatchID, 0)
    DECLARE csrLines CURSOR LOCAL FOR
        SELECT CustomerOrderLine.ID, CustomerOrderLine.CustomerOrderID, ISNULL(NULLIF(ProdAltUOM.ConversionQty, 0), 1),
            (CustomerOrderLine.QtyOrdered - CustomerOrderLine.QtyShipped) * ISNULL(NULLIF(ProdAltUOM.ConversionQty, 0), 1),
            CASE WHEN EXISTS (SELECT LaterLine.ID FROM CustomerOrderLine AS LaterLine INNER JOIN CustomerOrder AS LaterOrder ON LaterOrder.ID = LaterLine.CustomerOrderID
                WHERE LaterOrder.BulkPickSlipID = @BulkPickSlipID AND LaterLine.ProductID = @ProductID
                AND (@DestinationID = 0 OR LaterOrder.DestinationID = @DestinationID)
                AND LaterOrder.OperationalStatusID NOT IN (SELECT ID FROM Param WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND NumField1 = 8)
                AND (LaterOrder.ID > CustomerOrder.ID OR (LaterOrder.ID = CustomerOrder.ID AND LaterLine.ID > CustomerOrderLine.ID))) THEN 0 ELSE 1 END
        FROM CustomerOrderLine INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID
        LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID
        WHERE CustomerOrder.BulkPickSlipID = @BulkPickSlipID AND CustomerOrderLine.ProductID = @ProductID
        AND (@DestinationID = 0 OR CustomerOrder.DestinationID = @DestinationID)
        AND CustomerOrder.OperationalStatusID NOT IN (SELECT ID FROM Param WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND NumField1 = 8)
        ORDER BY CustomerOrder.ID, CustomerOrderLine.ID
    OPEN csrLines
    FETCH NEXT FROM csrLines INTO @LineID, @OrderID, @LineConversionQty, @SOHLacking, @IsLast
    WHILE @@FETCH_STATUS = 0
    BEGIN
        IF @SOHLacking < 0 SET @SOHLacking = 0
        SET @ShareShipped = CASE WHEN @IsLast = 1 OR @SOHShipped < @SOHLacking THEN @SOHShipped ELSE @SOHLacking END
        SET @SharePicked = CASE WHEN @IsLast = 1 OR @SOHPicked < @SOHLacking THEN @SOHPicked ELSE @SOHLacking END
        IF @ShareShipped <> 0 OR @SharePicked <> 0
        BEGIN
            INSERT INTO CustomerOrderBatchDetail (CustomerOrderID, CustomerOrderLineID, ProductID, ProdWHBatchBinID, SerialBatchID, SerialBatch, UseByDate, MfgDate, GradeID,
                QtyOrdered, QtyPicked, QtyShipped, SOHQtyOrdered, SOHQtyShipped, PackageID, PickedFlag, ScannedFlag)
            VALUES (@OrderID, @LineID, @ProductID, @ProdWHBatchBinID, @SerialBatchID, @SerialBatch, @UseByDate, @MfgDate, @GradeID,
                0, @SharePicked / @LineConversionQty, @ShareShipped / @LineConversionQty, 0, @ShareShipped, @PackageID, @PickedFlag, 1)
            UPDATE CustomerOrderLine SET QtyShipped = QtyShipped + @ShareShipped / @LineConversionQty,
                BackOrderQty = CASE WHEN BackOrderQty = 0 OR QtyOrdered - QtyShipped - @ShareShipped / @LineConversionQty < 0 THEN 0
                    ELSE QtyOrdered - QtyShipped - @ShareShipped / @LineConversionQty END
            WHERE ID = @LineID
        END
        SET @SOHShipped = @SOHShipped - @ShareShipped
        SET @SOHPicked = @SOHPicked - @SharePicked
        FETCH NEXT FROM csrLines INTO @LineID, @OrderID, @LineConversionQty, @SOHLacking, @IsLast
    END
    CLOSE csrLines
    DEALLOCATE csrLines
END
GO
-- Server queue, bulk pick slips: a scanned batch of a product (in the unit @ProductUOMID) was taken from another bin
-- (@StockBinLocationID) than the one the slip names (@BinLocationID): the stock moves there first, with a stock movement out of
-- the one bin and into the other, in the slip's principal and warehouse.
CREATE PROCEDURE [dbo].[PickCustOrderBulkSlipkMoveStock] @BulkPickSlipID INT, @QtyPicked DECIMAL(18,6), @BinLocationID INT, @ProductID INT, @ProductUOMID INT,
    @SerialBatch NVARCHAR(255), @GradeID INT, @UseByDate DATETIME, @MfgDate DATETIME, @DestinationID INT, @StockBinLocationID INT, @UserID INT
AS
BEGIN
    DECLARE @PrincipalID INT
    DECLARE @WarehouseID INT
    DECLARE @SOHQty DECIMAL(18,6)
    SET @SerialBatch = ISNULL(@SerialBatch, '')
    SELECT @PrincipalID = PrincipalID, @WarehouseID = WarehouseID FROM CustomerOrderBulkSlip WHERE ID = @BulkPickSlipID
    SELECT @SOHQty = NULLIF(ConversionQty, 0) FROM ProdAltUOM WHERE ID = @ProductUOMID
    SET @SOHQty = @QtyPicked * ISNULL(@SOHQty, 1)
    INSERT INTO WMS_ProdWHBatchBin (PrincipalID, ProductID, WarehouseID, Serial_Batch, GradeID, UseByDate, MfgDate, BinLocationID, Active, SOHQty, ReservedQty)
    SELECT @PrincipalID, @ProductID, @WarehouseID, @SerialBatch, @GradeID, @UseByDate, @MfgDate, Bins.BinLocationID, 1, 0, 0
    FROM (SELECT @StockBinLocationID AS BinLocationID UNION SELECT @BinLocationID) AS Bins
    WHERE NOT EXISTS (SELECT ID FROM WMS_ProdWHBatchBin WHERE PrincipalID = @PrincipalID AND WarehouseID = @WarehouseID AND ProductID = @ProductID
        AND BinLocationID = Bins.BinLocationID AND Serial_Batch = @SerialBatch AND GradeID = @GradeID
        AND ISNULL(UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01'))
    UPDATE WMS_ProdWHBatchBin SET SOHQty = SOHQty + CASE WHEN BinLocationID = @BinLocationID THEN @SOHQty ELSE -@SOHQty END, LastMovement = GETDATE()
    WHERE PrincipalID = @PrincipalID AND WarehouseID = @WarehouseID AND ProductID = @ProductID AND BinLocationID IN (@StockBinLocationID, @BinLocationID)
    AND Serial_Batch = @SerialBatch AND GradeID = @GradeID
    AND ISNULL(UseByDate, '1900-01-01') = ISNULL(@UseByDate, '1900-01-01') AND ISNULL(MfgDate, '1900-01-01') = ISNULL(@MfgDate, '1900-01-01')
    INSERT INTO WMS_StockTransaction (PrincipalID, ProductID, WarehouseID, BinLocationID, Serial_Batch, GradeID, UseByDate, MfgDate, Qty, TransactionQty, UOMID,
        TransactionDate, DocumentDate, TransactionType, ReferenceID, UserID, IsProcessed)
    VALUES (@PrincipalID, @ProductID, @WarehouseID, @StockBinLocationID, @SerialBatch, @GradeID, @UseByDate, @MfgDate, -@SOHQty, -@QtyPicked, @ProductUOMID,
        GETDATE(), GETDATE(), 3, @BulkPickSlipID, @UserID, 1)
    INSERT INTO WMS_StockTransaction (PrincipalID, ProductID, WarehouseID, BinLocationID, Serial_Batch, GradeID, UseByDate, MfgDate, Qty, TransactionQty, UOMID,
        TransactionDate, DocumentDate, TransactionType, ReferenceID, UserID, IsProcessed)
    VALUES (@PrincipalID, @ProductID, @WarehouseID, @BinLocationID, @SerialBatch, @GradeID, @UseByDate, @MfgDate, @SOHQty, @QtyPicked, @ProductUOMID,
        GETDATE(), GETDATE(), 3, @BulkPickSlipID, @UserID, 1)
END
GO
-- Server queue, bulk pick slips: a cross-dock freight item of the slip's manifest (a consignment's item line, no warehouse stock)
-- scanned as picked takes the scan's time.
CREATE PROCEDURE [dbo].[SaveCustOrdCrossDockPick] @BulkPickSlipID INT, @CNItemLineID INT, @PickedFlag INT
AS
BEGIN
    UPDATE TMS_CNItemLine SET LastScanDate = GETDATE()
    WHERE ID = @CNItemLineID AND @PickedFlag = 1
    AND ID IN (SELECT TMS_ManifestLine.CNItemLineID FROM TMS_ManifestLine INNER JOIN CustomerOrderBulkSlip ON CustomerOrderBulkSlip.ManifestID = TMS_ManifestLine.ManifestID
        WHERE CustomerOrderBulkSlip.ID = @BulkPickSlipID)
END
GO
-- Server queue, stock orders: a stock order made on a handheld, from its principal, warehouse, reference and user; status
-- Entered, its lines follow from the queue.
CREATE PROCEDURE [dbo].[InsertStockOrder] @PrincipalID INT, @WarehouseID INT, @Reference NVARCHAR(255), @UserID INT
AS
BEGIN
    INSERT INTO StockOrder (PrincipalID, WarehouseID, Reference, EnteredByID, LastUserID, OrderDate, DateEntered, LastUpdated, StatusID)
    VALUES (@PrincipalID, @WarehouseID, ISNULL(@Reference, ''), @UserID, @UserID, GETDATE(), GETDATE(), GETDATE(),
        ISNULL((SELECT MIN(ID) FROM Param WHERE Param = 'STOCK_ORDER_STATUS' AND NumField1 = 1), 0))
END
GO
-- Server queue, stock orders: before the queue saves a receipt again, what the order has on order comes off the warehouse stock
-- (its lines) and its batches (its batch details), unless the order is in Exception, and its lines have received nothing.
CREATE PROCEDURE [dbo].[RollbackStockOrder] @StockOrderID INT
AS
BEGIN
    UPDATE WMS_ProdWH SET OnOrderQty = WMS_ProdWH.OnOrderQty - Lines.SOHQtyOrdered
    FROM WMS_ProdWH
    INNER JOIN (SELECT SUM(StockOrderLine.SOHQtyOrdered) AS SOHQtyOrdered, StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID
        FROM StockOrderLine INNER JOIN StockOrder ON StockOrder.ID = StockOrderLine.StockOrderID
        WHERE StockOrder.ID = @StockOrderID
        AND StockOrder.StatusID NOT IN (SELECT ID FROM Param WHERE Param = 'STOCK_ORDER_STATUS' AND NumField1 = 5)
        GROUP BY StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID) AS Lines
    ON Lines.PrincipalID = WMS_ProdWH.PrincipalID AND Lines.WarehouseID = WMS_ProdWH.WarehouseID AND Lines.ProductID = WMS_ProdWH.ProductID
    UPDATE WMS_ProdWHBatch SET OnOrderQty = WMS_ProdWHBatch.OnOrderQty - Batches.SOHQtyOrdered
    FROM WMS_ProdWHBatch
    INNER JOIN (SELECT SUM(StockOrderBatchDetail.SOHQtyOrdered) AS SOHQtyOrdered, StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID,
            StockOrderBatchDetail.SerialBatch, StockOrderBatchDetail.GradeID, ISNULL(StockOrderBatchDetail.UseByDate, '1900-01-01') AS UseByDate,
            ISNULL(StockOrderBatchDetail.MfgDate, '1900-01-01') AS MfgDate
        FROM StockOrderBatchDetail INNER JOIN StockOrderLine ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID
        INNER JOIN StockOrder ON StockOrder.ID = StockOrderLine.StockOrderID
        WHERE StockOrder.ID = @StockOrderID
        AND StockOrder.StatusID NOT IN (SELECT ID FROM Param WHERE Param = 'STOCK_ORDER_STATUS' AND NumField1 = 5)
        GROUP BY StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID, StockOrderBatchDetail.SerialBatch, StockOrderBatchDetail.GradeID,
            ISNULL(StockOrderBatchDetail.UseByDate, '1900-01-01'), ISNULL(StockOrderBatchDetail.MfgDate, '1900-01-01')) AS Batches
    ON Batches.PrincipalID = WMS_ProdWHBatch.PrincipalID AND Batches.WarehouseID = WMS_ProdWHBatch.WarehouseID AND Batches.ProductID = WMS_ProdWHBatch.ProductID
    AND Batches.SerialBatch = WMS_ProdWHBatch.Serial_Batch AND Batches.GradeID = WMS_ProdWHBatch.GradeID
    AND Batches.UseByDate = ISNULL(WMS_ProdWHBatch.UseByDate, '1900-01-01') AND Batches.MfgDate = ISNULL(WMS_ProdWHBatch.MfgDate, '1900-01-01')
    UPDATE StockOrderLine SET QtyReceived = 0, SOHQtyReceived = 0 WHERE StockOrderID = @StockOrderID
END
GO
-- Server queue, stock orders: the mirror of dbo.RollbackStockOrder's first part: what the order's lines and batch details order
-- goes back on order, unless the order is in Exception.
CREATE PROCEDURE [dbo].[ReApplyStockOrderOnOrder] @StockOrderID INT
AS
BEGIN
    UPDATE WMS_ProdWH SET OnOrderQty = WMS_ProdWH.OnOrderQty + Lines.SOHQtyOrdered
    FROM WMS_ProdWH
    INNER JOIN (SELECT SUM(StockOrderLine.SOHQtyOrdered) AS SOHQtyOrdered, StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID
        FROM StockOrderLine INNER JOIN StockOrder ON StockOrder.ID = StockOrderLine.StockOrderID
        WHERE StockOrder.ID = @StockOrderID
        AND StockOrder.StatusID NOT IN (SELECT ID FROM Param WHERE Param = 'STOCK_ORDER_STATUS' AND NumField1 = 5)
        GROUP BY StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID) AS Lines
    ON Lines.PrincipalID = WMS_ProdWH.PrincipalID AND Lines.WarehouseID = WMS_ProdWH.WarehouseID AND Lines.ProductID = WMS_ProdWH.ProductID
    UPDATE WMS_ProdWHBatch SET OnOrderQty = WMS_ProdWHBatch.OnOrderQty + Batches.SOHQtyOrdered
    FROM WMS_ProdWHBatch
    INNER JOIN (SELECT SUM(StockOrderBatchDetail.SOHQtyOrdered) AS SOHQtyOrdered, StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID,
            StockOrderBatchDetail.SerialBatch, StockOrderBatchDetail.GradeID, ISNULL(StockOrderBatchDetail.UseByDate, '1900-01-01') AS UseByDate,
            ISNULL(StockOrderBatchDetail.MfgDate, '1900-01-01') AS MfgDate
        FROM StockOrderBatchDetail INNER JOIN StockOrderLine ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID
        INNER JOIN StockOrder ON StockOrder.ID = StockOrderLine.StockOrderID
        WHERE StockOrder.ID = @StockOrderID
        AND StockOrder.StatusID NOT IN (SELECT ID FROM Param WHERE Param = 'STOCK_ORDER_STATUS' AND NumField1 = 5)
        GROUP BY StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID, StockOrderBatchDetail.SerialBatch, StockOrderBatchDetail.GradeID,
            ISNULL(StockOrderBatchDetail.UseByDate, '1900-01-01'), ISNULL(StockOrderBatchDetail.MfgDate, '1900-01-01')) AS Batches
    ON Batches.PrincipalID = WMS_ProdWHBatch.PrincipalID AND Batches.WarehouseID = WMS_ProdWHBatch.WarehouseID AND Batches.ProductID = WMS_ProdWHBatch.ProductID
    AND Batches.SerialBatch = WMS_ProdWHBatch.Serial_Batch AND Batches.GradeID = WMS_ProdWHBatch.GradeID
    AND Batches.UseByDate = ISNULL(WMS_ProdWHBatch.UseByDate, '1900-01-01') AND Batches.MfgDate = ISNULL(WMS_ProdWHBatch.MfgDate, '1900-01-01')
END
GO
-- Server queue, stock orders: a scanned bin line of a stock order's receipt. With @StockOrderLineID 0 the product gets a new line on
-- the order (in the unit @UOMID, a ProdAltUOM or its UOM, ordered @QtyOrdered). The batch detail keeps the serial or batch,
-- grade, dates, bin, scan flag and what was ordered; what was received is held as scanned (PDAQtyReceived) when the whole receipt
-- is rolled back to Entered (@IsReceiptAll 1), else it is received on the detail and its line, in stock units too.
CREATE PROCEDURE [dbo].[SaveStockorderBinLine] @StockOrderID INT, @StockOrderLineID INT, @ProductID INT, @SerialBatch NVARCHAR(255),
    @QtyReceived DECIMAL(18,6), @UOMID INT, @GradeID INT, @UseByDate DATETIME, @MfgDate DATETIME, @BinLocationID INT, @ScannedFlag INT,
    @IsReceiptAll INT, @QtyOrdered DECIMAL(18,6)
AS
BEGIN
    DECLARE @LineID INT
    DECLARE @ProductUOMID INT
    DECLARE @ConversionQty DECIMAL(18,6)
    DECLARE @Received DECIMAL(18,6)
    SET @LineID = @StockOrderLineID
    SELECT @ProductUOMID = ID, @ConversionQty = ConversionQty FROM ProdAltUOM WHERE ProductID = @ProductID AND (UOMID = @UOMID OR ID = @UOMID)
    IF @ProductUOMID IS NULL SET @ProductUOMID = @UOMID
    IF @ConversionQty IS NULL OR @ConversionQty = 0 SET @ConversionQty = 1
    SET @Received = CASE WHEN @IsReceiptAll = 1 THEN 0 ELSE @QtyReceived END
    IF @LineID <= 0
    BEGIN
        INSERT INTO StockOrderLine (StockOrderID, ProductID, ProductUOMID, QtyOrdered, SOHQtyOrdered, OriginalDate, LineNumber)
        VALUES (@StockOrderID, @ProductID, @ProductUOMID, @QtyOrdered, @QtyOrdered * @ConversionQty, GETDATE(),
            CAST(ISNULL((SELECT COUNT(ID) FROM StockOrderLine WHERE StockOrderID = @StockOrderID), 0) + 1 AS NVARCHAR(50)))
        SET @LineID = @@IDENTITY
    END
    UPDATE StockOrderLine SET QtyReceived = QtyReceived + @Received, SOHQtyReceived = SOHQtyReceived + @Received * @ConversionQty
    WHERE ID = @LineID
    INSERT INTO StockOrderBatchDetail (StockOrderID, StockOrderLineID, SerialBatch, UseByDate, MfgDate, GradeID, BinLocationID, ScannedFlag,
        QtyOrdered, SOHQtyOrdered, QtyReceived, SOHQtyReceived, PDAQtyReceived)
    VALUES (@StockOrderID, @LineID, ISNULL(@SerialBatch, ''), @UseByDate, @MfgDate, @GradeID, @BinLocationID, @ScannedFlag,
        @QtyOrdered, @QtyOrdered * @ConversionQty, @Received, @Received * @ConversionQty, CASE WHEN @IsReceiptAll = 1 THEN @QtyReceived ELSE 0 END)
END
GO
-- The purchase request and request line statuses and the request types (NumField1 holds ePurchaseRequestStatus,
-- ePurchaseRequestLineStatus, ePurchaseRequestType).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_TYPE', 'STK', 'Stock request', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_TYPE', 'SUN', 'Sundry request', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_STATUS', 'ENT', 'Entered', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_STATUS', 'APP', 'Approved', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_STATUS', 'COM', 'Completed', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_STATUS', 'CAN', 'Cancelled', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_LINE_STATUS', 'ENT', 'Entered', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_LINE_STATUS', 'APP', 'Approved', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_LINE_STATUS', 'SRC', 'Sourced', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_LINE_STATUS', 'COM', 'Completed', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_REQUEST_LINE_STATUS', 'CAN', 'Cancelled', 5)
GO
-- The purchase order types that the code knows by number (NumField1 and Value hold ePurchaseOrderType: the in-transit stock
-- transfer is 10, which the order lines look up by Value).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_TYPE', 'SUNDRY', 'Sundry order', 1, '1')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_TYPE', 'INDENT', 'Indent', 2, '2')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_TYPE', 'TRANSFER', 'Stock transfer', 10, '10')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('PURCHASE_ORDER_TYPE', 'CONSIGN', 'Consignment', 4, '4')
GO
-- The purchase credit statuses and financial statuses that the code knows by number (NumField1 holds ePurchaseCreditStatus /
-- ePurchaseCreditFinStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_CREDIT_STATUS', 'ENT', 'Entered', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_CREDIT_STATUS', 'REQ', 'Requested', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_CREDIT_STATUS', 'PJG', 'Pick job generated', 3)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_CREDIT_STATUS', 'DES', 'Despatched', 4)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_CREDIT_FIN_STATUS', 'ENT', 'Entered', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_CREDIT_FIN_STATUS', 'PRI', 'Priced', 2)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_CREDIT_FIN_STATUS', 'INV', 'Invoiced', 3)
GO
-- Stored statements of purchase orders: an order's lines (the caller appends ORDER BY Order_By), its batches and its extra charges.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdPurchaseOrderProduct', 'SELECT [PurchaseOrderLine].[ID], [PurchaseOrderLine].[LineNumber], [PurchaseOrderLine].[PurchaseOrderID], [PurchaseOrderLine].[ProductID], [PurchaseOrderLine].[QtyOrdered], [PurchaseOrderLine].[ProductUOMID], [PurchaseOrderLine].[SOHQtyOrdered], [PurchaseOrderLine].[QtyConfirmed], [PurchaseOrderLine].[SOHQtyConfirmed], [PurchaseOrderLine].[QtyReceived], [PurchaseOrderLine].[SOHQtyReceived], [PurchaseOrderLine].[QtyBackOrder], [PurchaseOrderLine].[OriginalDate], [PurchaseOrderLine].[ShippingDate], [PurchaseOrderLine].[LineStatusID], [PurchaseOrderLine].[ETADate], [PurchaseOrderLine].[PurchaseCategoryID], [PurchaseOrderLine].[CustomerOrderID], [PurchaseOrderLine].[ManufactJobID], [PurchaseOrderLine].[UnitCost], [PurchaseOrderLine].[OrigUnitCost], [PurchaseOrderLine].[Notes], [PurchaseOrderLine].[OrigPurchaseOrderLineID], [PurchaseOrderLine].[LineExtendedCost], [PurchaseOrderLine].[Tax], [PurchaseOrderLine].[ExciseID], [PurchaseOrderLine].[ExciseUnit], [PurchaseOrderLine].[ExciseRate], [PurchaseOrderLine].[LineTotal], [PurchaseOrderLine].[TaxID], [PurchaseOrderLine].[JobExtMovementID], [PurchaseOrderLine].[LocalUnitCost], [PurchaseOrderLine].[LocalExtendedCost], [PurchaseOrderLine].[ManualPrice], [PurchaseOrderLine].[BatchCardID], [PurchaseOrderLine].[PromotionPriceID], [PurchaseOrderLine].[PurchaseRequestLineID], [PurchaseOrderLine].[PromoDiscValue], [PurchaseOrderLine].[CurrentStockOnHand], [PurchaseOrderLine].[ServiceJobID], [PurchaseOrderLine].[LocalLandedUnitCost], [PurchaseOrderLine].[SalesOrderID], [PurchaseOrderLine].[PackageTypeID], [PurchaseOrderLine].[ImportDutyPct], [PurchaseOrderLine].[PurchaseFreightPct], [PurchaseOrderLine].[ImportDutyAmtLocal], [PurchaseOrderLine].[PurchaseFreightAmtLocal], [PurchaseOrderLine].[SpecialPriceFlag], [PurchaseOrderLine].[DiscountAmount], [PurchaseOrderLine].[DiscountPerc], [PurchaseOrderLine].[DiscountedUnitCost], [PurchaseOrderLine].[WarehouseStockOnHand], CASE WHEN [Product].[SundryItem] = 1 OR [Product].[ID] IS NULL THEN [PurchaseOrderLine].[ProductDesc] ELSE ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) END AS [ProductDesc], ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product].[ShortDescription], '''') AS [ProductShortDesc], '''' AS [ManufactJobCode], [Product].[TraceabilityID], [P_Tax].[NumField1] AS [TaxPercentage], [Product].[NonInventoryItem] AS [NonInventory], [Product].[ProductGroupID], [ProductUOM].[UOMID], [ProductUOM].[ConversionQty] AS [UOMConvQty], ISNULL([P_ProductUOM_ML].[Code], [P_ProductUOM].[Code]) AS [ProductUOMCode], [WMS_ProdWH].[BinLocationID] FROM [PurchaseOrderLine] INNER JOIN [PurchaseOrder] ON [PurchaseOrder].[ID] = [PurchaseOrderLine].[PurchaseOrderID] LEFT JOIN [Product] ON [Product].[ID] = [PurchaseOrderLine].[ProductID] LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID% LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [PurchaseOrderLine].[ProductUOMID] LEFT JOIN [Param] AS [P_ProductUOM] ON [P_ProductUOM].[ID] = [ProductUOM].[UOMID] LEFT JOIN [Param_ML] AS [P_ProductUOM_ML] ON [P_ProductUOM_ML].[ParamID] = [P_ProductUOM].[ID] AND [P_ProductUOM_ML].[LanguageID] = %LangID% LEFT JOIN [Param] AS [P_Tax] ON [P_Tax].[ID] = [PurchaseOrderLine].[TaxID] LEFT JOIN [WMS_ProdWH] ON [WMS_ProdWH].[WarehouseID] = [PurchaseOrder].[WarehouseID] AND [WMS_ProdWH].[PrincipalID] = [PurchaseOrder].[PrincipalID] AND [WMS_ProdWH].[ProductID] = [PurchaseOrderLine].[ProductID] WHERE [PurchaseOrderLine].[PurchaseOrderID] = %PurchaseOrderID%', '[PurchaseOrderLine].[ID]', 'Purchase order lines')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdPurchaseOrderBatches', 'SELECT [PurchaseOrderBatchDetail].* FROM [PurchaseOrderBatchDetail] WHERE [PurchaseOrderBatchDetail].[PurchaseOrderID] = %PurchaseOrderID% ORDER BY [PurchaseOrderBatchDetail].[PurchaseOrderLineID], [PurchaseOrderBatchDetail].[ID]', '', 'Purchase order batches')
GO
-- Stored statement of purchase requests: a request's lines (%IsSundry% 1: the description typed on the line, else the
-- product's), with their product and unit codes; the caller appends ORDER BY Order_By.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdPurchaseRequestProduct', 'SELECT [PurchaseRequestLine].[ID], [PurchaseRequestLine].[LineNumber], [PurchaseRequestLine].[PurchaseRequestID], [PurchaseRequestLine].[WarehouseID], [PurchaseRequestLine].[ProductID], CASE WHEN %IsSundry% = 1 OR [Product].[ID] IS NULL THEN [PurchaseRequestLine].[ProductDesc] ELSE ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) END AS [ProductDesc], [PurchaseRequestLine].[ProductUOMID], [PurchaseRequestLine].[QtyRequested], [PurchaseRequestLine].[SOHQtyRequested], [PurchaseRequestLine].[QtyApproved], [PurchaseRequestLine].[SOHQtyApproved], [PurchaseRequestLine].[RequiredDate], [PurchaseRequestLine].[ApprovedDate], [PurchaseRequestLine].[ApprovedByID], [PurchaseRequestLine].[LineStatusID], [PurchaseRequestLine].[PurchaseOrderID], [PurchaseRequestLine].[UnitCost], [PurchaseRequestLine].[LineExtendedCost], [PurchaseRequestLine].[TaxID], [PurchaseRequestLine].[Tax], [PurchaseRequestLine].[LineTotal], [PurchaseRequestLine].[Notes], ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product].[ShortDescription], '''') AS [ProductShortDesc], ISNULL([P_ProductUOM_ML].[Code], [P_ProductUOM].[Code]) AS [ProductUOMCode] FROM [PurchaseRequestLine] LEFT JOIN [Product] ON [Product].[ID] = [PurchaseRequestLine].[ProductID] LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID% LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [PurchaseRequestLine].[ProductUOMID] LEFT JOIN [Param] AS [P_ProductUOM] ON [P_ProductUOM].[ID] = [ProductUOM].[UOMID] LEFT JOIN [Param_ML] AS [P_ProductUOM_ML] ON [P_ProductUOM_ML].[ParamID] = [P_ProductUOM].[ID] AND [P_ProductUOM_ML].[LanguageID] = %LangID% WHERE [PurchaseRequestLine].[PurchaseRequestID] = %PurchaseRequestID%', '[PurchaseRequestLine].[LineNumber]', 'Purchase request lines')
GO
-- Stored statement of sales order templates: a template's lines with the stock of their products (the caller appends ORDER BY Order_By).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdSalesOrderLines_Template', 'SELECT * FROM ( SELECT [SalesOrderLine_Template].[ID] , [SalesOrderLine_Template].[SalesOrderID] , [SalesOrderLine_Template].[LineNumber] , [SalesOrderLine_Template].[LineTypeID] , [SalesOrderLine_Template].[ProductID] , [SalesOrderLine_Template].[ProductUOMID] , [SalesOrderLine_Template].[QtyOrdered] , [SalesOrderLine_Template].[SOHQtyOrdered] , [SalesOrderLine_Template].[QtyShipped] , [SalesOrderLine_Template].[SOHQtyShipped] , [SalesOrderLine_Template].[BackOrderQty] , [SalesOrderLine_Template].[LineCompleted] , [SalesOrderLine_Template].[UnitCost] , 0 AS [LocalUnitPrice] , [SalesOrderLine_Template].[TaxID] , [SalesOrderLine_Template].[ExciseID] , [SalesOrderLine_Template].[ExciseUnit] , [SalesOrderLine_Template].[ExciseRate] , [SalesOrderLine_Template].[TaxRate] , [SalesOrderLine_Template].[Tax] , [SalesOrderLine_Template].[LineTotal] , [SalesOrderLine_Template].[LineExtension] , 0 AS [LocalLineExtension] , [SalesOrderLine_Template].[Comment] , [SalesOrderLine_Template].[Tint] , [SalesOrderLine_Template].[InvoiceLineID] , [SalesOrderLine_Template].[ConsolidPickingSlipID] , [SalesOrderLine_Template].[SOHQuantity] , [SalesOrderLine_Template].[DiscPercentage] , [SalesOrderLine_Template].[DiscountAmount] , [SalesOrderLine_Template].[UnitPrice] , [SalesOrderLine_Template].[DespatchDate] , [SalesOrderLine_Template].[ManualPrice] , [SalesOrderLine_Template].[CataloguePrice] , 0 AS VoucherID , SalesOrder_Template.WarehouseID AS WarehouseID , 0 AS ConsignmentID , 0 AS OrigSalesOrderLineID , CASE WHEN Product.SundryItem = 1 THEN [SalesOrderLine_Template].[ProductDesc] ELSE ISNULL(Product_ML.LongDescription, Product.LongDescription) END AS ProductDesc , [SalesOrderLine_Template].[ProductID] AS [OrigProductID] , [SalesorderLine_Template].[PromotionPriceID] , [SalesorderLine_Template].[UnitPriceDiscPerc] , [SalesOrderLine_Template].[KiloPriced] , [SalesOrderLine_Template].[TotalWeightEntered] , [SalesOrderLine_Template].[PricingEffectiveID] , [SalesOrderLine_Template].[OnCostFreight] , [SalesOrderLine_Template].[TotalWeight] , [SalesOrderLine_Template].[TotalVolume] , [SalesOrderLine_Template].[SystemPrice] , [SalesOrderLine_Template].[PromoDiscValue] , [SalesOrderLine_Template].[ManualCost] , '''' as ColorRow , 0 AS ProductCostProvisionalFlag , 0 AS NonInventory , 0 AS PurchaseOrderLineID , '''' AS PurchaseOrderNo , [Product].[KiloPriced] as ProductKiloPriced , [Product].[AlwaysPackaged] , [Product].[PackSize] , [Product].[NonInventoryItem] AS NonInventoryItem , [Product].[ProductGroupID] , [Product].[ProductStyleID] , [Product].[Code] AS [ProductCode] , [ProductUOMParam].[Code] AS [ProductUOMCode] , [TaxParam].[Code] AS [TaxCode] , [Excise].[Code] AS [ExciseCode] , [Product].[TraceabilityID] , ISNULL([Product].[SundryItem], 0) AS SundryItem , [ProductUOM].[ConversionQty] AS UOMConvQty , [SalesOrderLine_Template].[QtyOrdered] AS [OrigQtyOrdered] , [SalesOrderLine_Template].[DespatchDate] AS [OrigDespatchDate] , [SalesOrderLine_Template].[QtyShipped] AS [OrigQtyShipped] , [SalesOrderLine_Template].[UnitPrice] AS [OrigUnitPrice] , [SalesOrderLine_Template].[ManualPrice] AS [OrigManualPrice] , [SalesOrderLine_Template].[ProductUOMID] AS [OrigProductUOMID] , [SalesOrderLine_Template].[DiscPercentage] AS [OrigDiscPercentage] , CASE WHEN SalesOrder_Template.IsCreditNote = 1 THEN 0 ELSE [SalesOrderLine_Template].[SOHQuantity] END AS [OrigSOHQuantity] , WMS_ProdWH.BinLocationID , [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty, [WMS_ProdWH].[SOHQty] AS StockSOHQty , [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty , [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty , [WMS_ProdWH].[StocktakeQty] , [WMS_ProdWH].[MinOrderQty] , [WMS_ProdWH].[OrderMultiple] , CAST(0 AS BigInt) AS ProdWHBatchBinID , CASE WHEN [SalesOrderLine_Template].[QtyShipped] >= 0 THEN 1 ELSE 0 END AS DebitLine , 0 AS LitreUOMID , 0 AS LitreConversionQty , CASE WHEN [SalesOrderLine_Template].[ManualPrice] = 1 THEN [SalesOrderLine_Template].[UnitPrice] * (1 + ([SalesOrderLine_Template].[TaxRate] / 100)) ELSE 0.00 END AS UnitPriceInclTax , ProductUOM.UOMID AS ParamUOMID , ProductUOM_SOH.ID AS SOHProductUOMID , [ProductUOMParam_SOH].[Code] AS [SOHProductUOMCode] , CustProd.ProductCode AS [CustProdCode] , CustProd.ProductDescription AS [CustProdDesc] , 0 AS RequiresDelivery , '''' AS RequiresDeliveryDesc FROM [SalesOrderLine_Template] LEFT JOIN [SalesOrder_Template] ON SalesOrder_Template.ID = SalesOrderLine_Template.SalesOrderID LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = SalesOrder_Template.WarehouseID AND WMS_ProdWH.ProductID = SalesOrderLine_Template.ProductID AND WMS_ProdWH.PrincipalID = -1 ) LEFT JOIN [Product] ON [Product].[ID] = [SalesOrderLine_Template].[ProductID] LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID% ) LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [SalesOrderLine_Template].[ProductUOMID] LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID] LEFT JOIN [Param_ML] AS [ProductUOMParam_ML] ON ([ProductUOMParam_ML].[ParamID] = [ProductUOMParam].[ID] AND [ProductUOMParam_ML].[LanguageID] = %LangID% ) LEFT JOIN [ProdAltUOM] AS [ProductUOM_SOH] ON [ProductUOM_SOH].[ProductID] = [Product].[ID] AND [ProductUOM_SOH].[UOMID] = [Product].[SOH_UOMID] LEFT JOIN [Param] AS [ProductUOMParam_SOH] ON [ProductUOMParam_SOH].[ID] = [ProductUOM_SOH].[UOMID] LEFT JOIN [Param_ML] AS [ProductUOMParam_SOH_ML] ON ([ProductUOMParam_SOH_ML].[ParamID] = [ProductUOMParam_SOH].[ID] AND [ProductUOMParam_SOH_ML].[LanguageID] = %LangID% ) LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderLine_Template].[TaxID] LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] AND [TaxParam_ML].[LanguageID] = %LangID% ) LEFT JOIN [Param] AS [Excise] ON [Excise].[ID] = [SalesOrderLine_Template].[ExciseID] LEFT JOIN [Param_ML] AS [Excise_ML] ON ([Excise_ML].[ParamID] = [Excise].[ID] AND [Excise_ML].[LanguageID] = %LangID% ) LEFT JOIN [WMS_CustomerProduct] AS [CustProd] ON ( [CustProd].[ProductID] = [Product].[ID] AND [CustProd].[Active] = 1 AND [CustProd].[CustomerID] = SalesOrder_Template.CustomerID ) ) AS [SalesOrderLine_Template] WHERE [SalesOrderID] = %SalesOrderID%', '[LineNumber], [ID]', 'Sales order template lines')
GO
-- Stored statements of purchase credits: a credit's lines, their batches and its extra charges; and a purchase order's extra charges.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdPurchaseCreditProduct', 'SELECT [PurchaseCreditLine].[ID], [PurchaseCreditLine].[LineNumber], [PurchaseCreditLine].[PurchaseCreditID], [PurchaseCreditLine].[ProductID], [PurchaseCreditLine].[ProductUOMID], [PurchaseCreditLine].[PurchaseCategoryID], [PurchaseCreditLine].[QtyCredited], [PurchaseCreditLine].[SOHQtyCredited], [PurchaseCreditLine].[QtyDespatched], [PurchaseCreditLine].[SOHQtyDespatched], [PurchaseCreditLine].[UnitCost], [PurchaseCreditLine].[LineExtendedCost], [PurchaseCreditLine].[Tax], [PurchaseCreditLine].[LineTotal], [PurchaseCreditLine].[TaxID], [PurchaseCreditLine].[Notes], [PurchaseCreditLine].[ManualPrice], [PurchaseCreditLine].[ProductID] AS [OrigProductID], CASE WHEN [Product].[SundryItem] = 1 OR [Product].[ID] IS NULL THEN [PurchaseCreditLine].[ProductDesc] ELSE ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) END AS [ProductDesc], ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[ShortDescription], [Product].[ShortDescription]) AS [ProductShortDesc], ISNULL([P_ProductUOM_ML].[Code], [P_ProductUOM].[Code]) AS [ProductUOMCode] FROM [PurchaseCreditLine] LEFT JOIN [Product] ON [Product].[ID] = [PurchaseCreditLine].[ProductID] LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID% LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [PurchaseCreditLine].[ProductUOMID] LEFT JOIN [Param] AS [P_ProductUOM] ON [P_ProductUOM].[ID] = [ProductUOM].[UOMID] LEFT JOIN [Param_ML] AS [P_ProductUOM_ML] ON [P_ProductUOM_ML].[ParamID] = [P_ProductUOM].[ID] AND [P_ProductUOM_ML].[LanguageID] = %LangID% WHERE [PurchaseCreditLine].[PurchaseCreditID] = %PurchaseCreditID% ORDER BY [PurchaseCreditLine].[ID]', '', 'Purchase credit lines')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdPurchaseCreditBatches', 'SELECT [PurchaseCreditBatchDetail].*, [WMS_ProdWHBatchBin].[BinLocationID] FROM [PurchaseCreditBatchDetail] LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [PurchaseCreditBatchDetail].[ProdWHBatchBinID] WHERE [PurchaseCreditBatchDetail].[PurchaseCreditID] = %PurchaseCreditID% ORDER BY [PurchaseCreditBatchDetail].[PurchaseCreditLineID], [PurchaseCreditBatchDetail].[ID]', '', 'Purchase credit batches')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdPurchaseCreditExtraCharge', 'SELECT [PurchaseCreditExtraCharges].*, ISNULL([ExtraCharge_ML].[Code], [ExtraCharge].[Code]) AS [ChargeCode], ISNULL([ExtraCharge_ML].[Description], [ExtraCharge].[Description]) AS [ChargeDesc] FROM [PurchaseCreditExtraCharges] LEFT JOIN [ExtraCharge] ON [ExtraCharge].[ID] = [PurchaseCreditExtraCharges].[ChargeID] LEFT JOIN [ExtraCharge_ML] ON [ExtraCharge_ML].[ExtraChargeID] = [ExtraCharge].[ID] AND [ExtraCharge_ML].[LanguageID] = %LangID% WHERE [PurchaseCreditExtraCharges].[PurchaseCreditID] = %PurchaseCreditID% ORDER BY [PurchaseCreditExtraCharges].[ChargePriority], [PurchaseCreditExtraCharges].[ID]', '', 'Purchase credit extra charges')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdPurchaseOrderExtraCharges', 'SELECT [PurchaseOrderExtraCharges].*, ISNULL([ExtraCharge_ML].[Code], [ExtraCharge].[Code]) AS [ChargeCode], ISNULL([ExtraCharge_ML].[Description], [ExtraCharge].[Description]) AS [ChargeDesc] FROM [PurchaseOrderExtraCharges] LEFT JOIN [ExtraCharge] ON [ExtraCharge].[ID] = [PurchaseOrderExtraCharges].[ChargeID] LEFT JOIN [ExtraCharge_ML] ON [ExtraCharge_ML].[ExtraChargeID] = [ExtraCharge].[ID] AND [ExtraCharge_ML].[LanguageID] = %LangID% WHERE [PurchaseOrderExtraCharges].[PurchaseOrderID] = %PurchaseOrderID% ORDER BY [PurchaseOrderExtraCharges].[ChargePriority], [PurchaseOrderExtraCharges].[ID]', '', 'Purchase order extra charges')
GO
-- Bulk pick slips: the lines of the orders about to go on a slip (%SalesOrderIDs%, %CustomerOrderIDs%) whose product the
-- orders together need more of, in stock units, than the warehouse (and, for customer orders, the principal) has free to pick.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdSalesPickPrompt', 'SELECT [SalesOrder].[ID] AS [SalesOrderID], [SalesOrder].[OrderNo], [SalesOrder].[BackOrderNo], [SalesOrderLine].[ID] AS [SalesOrderLineID], [SalesOrderLine].[LineNumber], [SalesOrderLine].[ProductID], ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc], [SalesOrderLine].[WarehouseID], [SalesOrderLine].[SOHQtyOrdered] AS [SOHQtyRequired], [Needed].[TotalSOHQtyRequired], ISNULL([Stock].[SOHQty], 0) - ISNULL([Stock].[ReservedQty], 0) AS [SOHQtyAvailable] FROM [SalesOrderLine] INNER JOIN [SalesOrder] ON [SalesOrder].[ID] = [SalesOrderLine].[SalesOrderID] INNER JOIN (SELECT [ProductID], [WarehouseID], SUM([SOHQtyOrdered]) AS [TotalSOHQtyRequired] FROM [SalesOrderLine] WHERE [SalesOrderID] IN (%SalesOrderIDs%) GROUP BY [ProductID], [WarehouseID]) AS [Needed] ON [Needed].[ProductID] = [SalesOrderLine].[ProductID] AND [Needed].[WarehouseID] = [SalesOrderLine].[WarehouseID] LEFT JOIN (SELECT [ProductID], [WarehouseID], SUM([SOHQty]) AS [SOHQty], SUM([ReservedQty]) AS [ReservedQty] FROM [WMS_ProdWH] GROUP BY [ProductID], [WarehouseID]) AS [Stock] ON [Stock].[ProductID] = [SalesOrderLine].[ProductID] AND [Stock].[WarehouseID] = [SalesOrderLine].[WarehouseID] INNER JOIN [Product] ON [Product].[ID] = [SalesOrderLine].[ProductID] LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID% WHERE [SalesOrderLine].[SalesOrderID] IN (%SalesOrderIDs%) AND [Product].[NonInventoryItem] = 0 AND [Needed].[TotalSOHQtyRequired] > ISNULL([Stock].[SOHQty], 0) - ISNULL([Stock].[ReservedQty], 0) ORDER BY [SalesOrder].[OrderNo], [SalesOrder].[BackOrderNo], [SalesOrderLine].[ID]', '', 'Orders short of stock')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('grdCustmerOrderPickPrompt', 'SELECT [CustomerOrder].[ID] AS [CustomerOrderID], [CustomerOrder].[OrderNo], [CustomerOrder].[BackOrderNo], [CustomerOrderLine].[ID] AS [CustomerOrderLineID], [CustomerOrderLine].[LineNumber], [CustomerOrderLine].[ProductID], ISNULL([Product_ML].[Code], [Product].[Code]) AS [ProductCode], ISNULL([Product_ML].[LongDescription], [Product].[LongDescription]) AS [ProductDesc], [CustomerOrder].[WarehouseID], [CustomerOrderLine].[SOHQuantity] AS [SOHQtyRequired], [Needed].[TotalSOHQtyRequired], ISNULL([WMS_ProdWH].[SOHQty], 0) - ISNULL([WMS_ProdWH].[ReservedQty], 0) AS [SOHQtyAvailable] FROM [CustomerOrderLine] INNER JOIN [CustomerOrder] ON [CustomerOrder].[ID] = [CustomerOrderLine].[CustomerOrderID] INNER JOIN (SELECT [CustomerOrderLine].[ProductID], [CustomerOrder].[WarehouseID], [CustomerOrder].[PrincipalID], SUM([CustomerOrderLine].[SOHQuantity]) AS [TotalSOHQtyRequired] FROM [CustomerOrderLine] INNER JOIN [CustomerOrder] ON [CustomerOrder].[ID] = [CustomerOrderLine].[CustomerOrderID] WHERE [CustomerOrderLine].[CustomerOrderID] IN (%CustomerOrderIDs%) GROUP BY [CustomerOrderLine].[ProductID], [CustomerOrder].[WarehouseID], [CustomerOrder].[PrincipalID]) AS [Needed] ON [Needed].[ProductID] = [CustomerOrderLine].[ProductID] AND [Needed].[WarehouseID] = [CustomerOrder].[WarehouseID] AND [Needed].[PrincipalID] = [CustomerOrder].[PrincipalID] LEFT JOIN [WMS_ProdWH] ON [WMS_ProdWH].[ProductID] = [CustomerOrderLine].[ProductID] AND [WMS_ProdWH].[WarehouseID] = [CustomerOrder].[WarehouseID] AND [WMS_ProdWH].[PrincipalID] = [CustomerOrder].[PrincipalID] INNER JOIN [Product] ON [Product].[ID] = [CustomerOrderLine].[ProductID] LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] AND [Product_ML].[LanguageID] = %LangID% WHERE [CustomerOrderLine].[CustomerOrderID] IN (%CustomerOrderIDs%) AND [Product].[NonInventoryItem] = 0 AND [Needed].[TotalSOHQtyRequired] > ISNULL([WMS_ProdWH].[SOHQty], 0) - ISNULL([WMS_ProdWH].[ReservedQty], 0) ORDER BY [CustomerOrder].[OrderNo], [CustomerOrder].[BackOrderNo], [CustomerOrderLine].[ID]', '', 'Orders short of stock')
GO
-- Stored statement frmDeliveryChargeAccountListbox (clsCustomerOrderShipmentDetail.GetDefaultSubcontractor and
-- clsServerQueue, which appends WHERE [Default] = 1, so it ends in a derived table): the delivery charge accounts of an
-- order's customer (%DEBTORID%, ReferenceTypeEnum 1) and of its destination (%SENDERRECEIVERID%, 2), one row an account,
-- with ID the subcontractor whose SUBCONTRACTOR_CHARGE_ACCOUNTS row is the charge account (the row holds its
-- subcontractor's ID in NumField1), and the charge and calculate accounts the order takes.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('frmDeliveryChargeAccountListbox', 'SELECT * FROM (SELECT CAST([ChargeAccount].[NumField1] AS INT) AS [ID], [DeliveryChargeAccount].[ChargeAccountID], [ChargeAccount].[Description] AS [ChargeAccount],
 [DeliveryChargeAccount].[CalculateAccountID], [CalculateAccount].[Description] AS [CalculateAccount], [DeliveryChargeAccount].[Default]
 FROM [DeliveryChargeAccount]
 INNER JOIN [Param] AS [ChargeAccount] ON [ChargeAccount].[ID] = [DeliveryChargeAccount].[ChargeAccountID]
 LEFT JOIN [Param] AS [CalculateAccount] ON [CalculateAccount].[ID] = [DeliveryChargeAccount].[CalculateAccountID]
 WHERE ([DeliveryChargeAccount].[ReferenceTypeEnum] = 1 AND [DeliveryChargeAccount].[ReferenceID] = %DEBTORID%)
 OR ([DeliveryChargeAccount].[ReferenceTypeEnum] = 2 AND [DeliveryChargeAccount].[ReferenceID] = %SENDERRECEIVERID%)) AS [DeliveryChargeAccounts]',
 '', 0, GETDATE(), 0, 0, 0, 0, 'Delivery charge accounts of a customer and a destination: %DEBTORID%, %SENDERRECEIVERID%; ID is the subcontractor.', 'Delivery charge accounts')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth])
VALUES ('frmDeliveryChargeAccountListbox', 'ChargeAccount', 'Charge account', '', 1, 150),
       ('frmDeliveryChargeAccountListbox', 'CalculateAccount', 'Calculate account', '', 2, 150),
       ('frmDeliveryChargeAccountListbox', 'Default', 'Default', '', 3, 60)
GO
-- ==== Services and the rest: tables, functions, procedures and stored statements ====
-- (issue 18 writes here)
-- Sync post-processing (clsSyncConfig.PostProcessSalesOrderLines): a warehouse's sales order commitments
-- (WMS_ProdWH rows of principal -1, as clsSalesOrderLine commits them) set back to the sum of the SOHQuantity of
-- its lines of open orders (entered to picked: CommittedQty) and of forecast orders (FcstCommittedQty).
CREATE PROCEDURE [dbo].[CorrectSalesOrderWHCommitments] @WarehouseID INT
AS
BEGIN
    UPDATE [WMS_ProdWH]
    SET [CommittedQty] = ISNULL((SELECT SUM(SOL.[SOHQuantity]) FROM [SalesOrderLine] AS SOL
                                INNER JOIN [SalesOrder] AS SO ON SO.[ID] = SOL.[SalesOrderID]
                                INNER JOIN [Param] AS ST ON ST.[ID] = SO.[OperationalStatusID]
                                WHERE SOL.[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND SOL.[ProductID] = [WMS_ProdWH].[ProductID]
                                  AND ST.[NumField1] IN (1, 2, 3, 4, 5)), 0),
        [FcstCommittedQty] = ISNULL((SELECT SUM(SOL.[SOHQuantity]) FROM [SalesOrderLine] AS SOL
                                    INNER JOIN [SalesOrder] AS SO ON SO.[ID] = SOL.[SalesOrderID]
                                    INNER JOIN [Param] AS ST ON ST.[ID] = SO.[OperationalStatusID]
                                    WHERE SOL.[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND SOL.[ProductID] = [WMS_ProdWH].[ProductID]
                                      AND ST.[NumField1] = 9), 0)
    WHERE [WMS_ProdWH].[WarehouseID] = @WarehouseID AND [WMS_ProdWH].[PrincipalID] = -1
END
GO
-- Sync post-processing (clsSyncConfig.PostProcessPurchaseOrderLines): a warehouse's on-order quantities (WMS_ProdWH,
-- per principal and product, as clsPurchaseOrderLine adds them) set back to the outstanding SOHQtyOrdered less
-- SOHQtyReceived of its open purchase orders (entered, created, authorised): stock transfers (type 10) as
-- InTransitQty, the others as OnOrderQty; forecast orders as FcstOnOrderQty.
CREATE PROCEDURE [dbo].[CorrectWHOnOrderQuantities] @WarehouseID INT
AS
BEGIN
    UPDATE [WMS_ProdWH]
    SET [OnOrderQty] = ISNULL((SELECT SUM(POL.[SOHQtyOrdered] - POL.[SOHQtyReceived]) FROM [PurchaseOrderLine] AS POL
                              INNER JOIN [PurchaseOrder] AS PO ON PO.[ID] = POL.[PurchaseOrderID]
                              INNER JOIN [Param] AS ST ON ST.[ID] = PO.[StatusID]
                              LEFT JOIN [Param] AS OT ON OT.[ID] = PO.[OrderTypeID]
                              WHERE PO.[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND PO.[PrincipalID] = [WMS_ProdWH].[PrincipalID]
                                AND POL.[ProductID] = [WMS_ProdWH].[ProductID] AND ST.[NumField1] IN (1, 4, 6) AND ISNULL(OT.[NumField1], 0) <> 10), 0),
        [InTransitQty] = ISNULL((SELECT SUM(POL.[SOHQtyOrdered] - POL.[SOHQtyReceived]) FROM [PurchaseOrderLine] AS POL
                                INNER JOIN [PurchaseOrder] AS PO ON PO.[ID] = POL.[PurchaseOrderID]
                                INNER JOIN [Param] AS ST ON ST.[ID] = PO.[StatusID]
                                INNER JOIN [Param] AS OT ON OT.[ID] = PO.[OrderTypeID]
                                WHERE PO.[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND PO.[PrincipalID] = [WMS_ProdWH].[PrincipalID]
                                  AND POL.[ProductID] = [WMS_ProdWH].[ProductID] AND ST.[NumField1] IN (1, 4, 6) AND OT.[NumField1] = 10), 0),
        [FcstOnOrderQty] = ISNULL((SELECT SUM(POL.[SOHQtyOrdered] - POL.[SOHQtyReceived]) FROM [PurchaseOrderLine] AS POL
                                  INNER JOIN [PurchaseOrder] AS PO ON PO.[ID] = POL.[PurchaseOrderID]
                                  INNER JOIN [Param] AS ST ON ST.[ID] = PO.[StatusID]
                                  WHERE PO.[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND PO.[PrincipalID] = [WMS_ProdWH].[PrincipalID]
                                    AND POL.[ProductID] = [WMS_ProdWH].[ProductID] AND ST.[NumField1] = 5), 0)
    WHERE [WMS_ProdWH].[WarehouseID] = @WarehouseID
END
GO
-- Company information (clsCompanyInfo): the one row of the company's names, addresses ([Address]),
-- contacts, ABN, GST type and bank account that every printout reads.
CREATE TABLE [CompanyInfo] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [TradingName] NVARCHAR(255) NULL,
    [PostalAddressID] INT NOT NULL DEFAULT 0,
    [PostalContact] NVARCHAR(255) NULL,
    [OperationAddressID] INT NOT NULL DEFAULT 0,
    [OperationContact] NVARCHAR(255) NULL,
    [TelephoneNo] NVARCHAR(50) NULL,
    [FaxNo] NVARCHAR(50) NULL,
    [EmailAddress] NVARCHAR(255) NULL,
    [ABN] NVARCHAR(50) NULL,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [GSTTypeID] INT NOT NULL DEFAULT 0,
    [BankAccountID] INT NOT NULL DEFAULT 0,
    [WebAddress] NVARCHAR(255) NULL,
    [OperCurrencyID] INT NOT NULL DEFAULT 0,
    [CompBranch] NVARCHAR(50) NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- Folders where documents are kept (clsDirectoryConfig): one row a DIRECTORY_TYPE parameter, whose
-- NumField1 holds eDirectoryType.
CREATE TABLE [DirectoryConfig] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DirectoryTypeID] INT NOT NULL DEFAULT 0,
    [DirectoryPath] NVARCHAR(500) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DIRECTORY_TYPE', 'DOCUMENT_TEMPLATE', 'Document templates', 1),
    ('DIRECTORY_TYPE', 'DOCUMENT_MASTER', 'Documents', 2), ('DIRECTORY_TYPE', 'DRIVER_DOCUMENTS', 'Driver documents', 3),
    ('DIRECTORY_TYPE', 'EMAIL_TEMPLATE', 'E-mail templates', 4), ('DIRECTORY_TYPE', 'CN_INVOICE_DOCUMENT', 'Consignment invoice documents', 5),
    ('DIRECTORY_TYPE', 'CN_SCAN_FILE', 'Consignment scan files', 6), ('DIRECTORY_TYPE', 'DOCUMENT_STORAGE', 'Document storage', 7),
    ('DIRECTORY_TYPE', 'CN_BARCODE_SCAN_FILE', 'Consignment barcode scan files', 8), ('DIRECTORY_TYPE', 'SERVICE_JOB_FILE', 'Service job files', 9),
    ('DIRECTORY_TYPE', 'ISSUE_DOCUMENT', 'Issue documents', 10), ('DIRECTORY_TYPE', 'TMS_XML_FILE', 'Generated transport XML files', 11),
    ('DIRECTORY_TYPE', 'CO_CONFIRMATION_FILE', 'Customer order confirmation files', 12), ('DIRECTORY_TYPE', 'REMOTE_SUPPORT', 'Remote support', 13),
    ('DIRECTORY_TYPE', 'AUTO_TASK_IMPORTED', 'Files imported by automatic tasks', 14), ('DIRECTORY_TYPE', 'CONSIGNMENT_PHOTO', 'Consignment photos', 15)
GO
-- Languages (clsLanguage): the base tables hold the default language; RTL = 1 for right-to-left.
CREATE TABLE [Language] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(20) NOT NULL DEFAULT '',
    [Description] NVARCHAR(100) NOT NULL DEFAULT '',
    [CultureInfoName] NVARCHAR(20) NOT NULL DEFAULT '',
    [RTL] INT NOT NULL DEFAULT 0
)
GO
INSERT INTO [Language] ([Code], [Description], [CultureInfoName], [RTL]) VALUES ('EN', 'English', 'en-AU', 0)
GO
-- Who created, saved or verified a record (clsUserUpdateLog): ReferenceTypeID names the kind of
-- record, UserUpdateTypeID holds eUserUpdateType.
CREATE TABLE [UserUpdateLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ReferenceSubID] INT NOT NULL DEFAULT 0,
    [UserUpdateTypeID] INT NOT NULL DEFAULT 0,
    [UpdateDate] DATETIME NULL,
    [UpdateUserID] INT NOT NULL DEFAULT 0
)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('USER_UPDATE_LOG_TYPE', 'CREATED', 'Created', 5),
    ('USER_UPDATE_LOG_TYPE', 'SAVED', 'Saved', 10), ('USER_UPDATE_LOG_TYPE', 'SUPERVISOR', 'Supervisor saved', 20),
    ('USER_UPDATE_LOG_TYPE', 'SECOND_SUPER', 'Second supervisor verification', 30), ('USER_UPDATE_LOG_TYPE', 'SIGNATURE', 'Signature image', 50)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('USER_UPDATE_LOG_REF_TYPE', 'FML_QA_ANSWERS', 'QA answers', 10),
    ('USER_UPDATE_LOG_REF_TYPE', 'FML_QA_ANSWERS_LINE', 'QA answer lines', 11), ('USER_UPDATE_LOG_REF_TYPE', 'FML_QC_INTERVAL', 'QC interval records', 20),
    ('USER_UPDATE_LOG_REF_TYPE', 'FML_QC_INTERVAL_LINE', 'QC interval record lines', 21), ('USER_UPDATE_LOG_REF_TYPE', 'FML_QC_CHECKPOINT', 'QC interval checkpoints', 22),
    ('USER_UPDATE_LOG_REF_TYPE', 'FML_POSITIVE_RELEASE', 'Positive releases', 30), ('USER_UPDATE_LOG_REF_TYPE', 'TMS_QA_ANSWERS', 'Transport QA answers', 40),
    ('USER_UPDATE_LOG_REF_TYPE', 'TMS_QA_ANSWERS_LINE', 'Transport QA answer lines', 41), ('USER_UPDATE_LOG_REF_TYPE', 'ADT_QA_ANSWERS_LINE', 'Audit QA answer lines', 51)
GO
-- Address corrections (clsAddressCorrection): a rule that replaces an entered name and address with its fixed form.
CREATE TABLE [AddressCorrection] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Address] NVARCHAR(255) NULL,
    [Suburb] NVARCHAR(255) NULL,
    [PostCode] NVARCHAR(255) NULL,
    [StateCode] NVARCHAR(255) NULL,
    [CountryCode] NVARCHAR(255) NULL,
    [NameFix] NVARCHAR(255) NULL,
    [AddressFix] NVARCHAR(255) NULL,
    [SuburbFix] NVARCHAR(255) NULL,
    [PostCodeFix] NVARCHAR(255) NULL,
    [StateIDFix] INT NOT NULL DEFAULT 0,
    [CountryIDFix] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
-- The audit log's standard messages (clsAuditLog_StandardMessage), by source, action and old/new value.
CREATE TABLE [AuditLog_StandardMessage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SourceEnum] INT NOT NULL DEFAULT 0,
    [ActionEnum] INT NOT NULL DEFAULT 0,
    [OldValue] NVARCHAR(255) NULL,
    [NewValue] NVARCHAR(255) NULL,
    [DefaultDescription] NVARCHAR(MAX) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedUserID] INT NOT NULL DEFAULT 0
)
GO
-- Commands sent to devices on a serial port (clsComPortCommands), with the port's settings.
CREATE TABLE [ComPortCommands] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [ComPort] NVARCHAR(255) NULL,
    [BaudRate] NVARCHAR(255) NULL,
    [Databits] NVARCHAR(MAX) NULL,
    [Parity] NVARCHAR(255) NULL,
    [StopBits] NVARCHAR(255) NULL,
    [BufferSize] INT NOT NULL DEFAULT 0,
    [ComMessage] NVARCHAR(MAX) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Created] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- CRM categories (clsCRM_Category) and the function groups allowed to use each one.
CREATE TABLE [CRM_Category] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [CRM_Category_FunctionGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CRM_CategoryID] INT NOT NULL DEFAULT 0,
    [FunctionGroupID] INT NOT NULL DEFAULT 0
)
GO
-- The saved layout of a data map's design screen (clsDataMapDesignLayout): one row an attribute of a table of the map.
CREATE TABLE [DataMapDesignLayout] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DataMapSelectID] INT NOT NULL DEFAULT 0,
    [TableTypeEnum] INT NOT NULL DEFAULT 0,
    [TableName] NVARCHAR(255) NULL,
    [Attribute] NVARCHAR(255) NULL,
    [Value] NVARCHAR(255) NULL
)
GO
-- Dangerous goods UN numbers (clsDangerousGoodsUNID) with their class and proper shipping name; a row's ID is its
-- UN number, which the insert writes.
CREATE TABLE [DG_UNIDInfo] (
    [ID] INT NOT NULL PRIMARY KEY,
    [UNIDText] NVARCHAR(MAX) NULL,
    [DGClassID] INT NOT NULL DEFAULT 0,
    [DGClassText] NVARCHAR(MAX) NULL,
    [DGProperShippingDescription] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
-- Documents: files attached to support notes, CRM notes (DocumentMaster), other records (DocumentFile, DocumentStorage by DOC_STORAGE_REF_TYPE and DOCUMENT_STORAGE_CATEGORY), and the product documentation (clsDocumentation).
CREATE TABLE [Document_Support_Note] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SupportNoteID] INT NOT NULL DEFAULT 0,
    [CreateByID] INT NOT NULL DEFAULT 0,
    [DocumentPath] NVARCHAR(255) NULL,
    [DocumentName] NVARCHAR(255) NULL,
    [CreateDate] DATETIME NULL
)
GO
CREATE TABLE [DocumentMaster] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [CRMNoteID] INT NOT NULL DEFAULT 0,
    [CreateByID] INT NOT NULL DEFAULT 0,
    [GroupID] INT NOT NULL DEFAULT 0,
    [DocumentPath] NVARCHAR(255) NULL,
    [DocumentName] NVARCHAR(255) NULL,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [CreateDate] DATETIME NULL
)
GO
CREATE TABLE [DocumentFile] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [LocalName] NVARCHAR(255) NULL,
    [NameOnServer] NVARCHAR(255) NULL,
    [DocumentFileType] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [SavedDate] DATETIME NULL,
    [Version] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DocumentStorage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [CategoryID] INT NOT NULL DEFAULT 0,
    [Filename] NVARCHAR(500) NULL,
    [Active] INT NOT NULL DEFAULT 1
)
GO
CREATE TABLE [Documentation] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DocumentationNo] NVARCHAR(255) NULL,
    [DocumentationType] INT NOT NULL DEFAULT 0,
    [InternalUse] INT NOT NULL DEFAULT 0,
    [Name] NVARCHAR(255) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [Documentation] NVARCHAR(255) NULL,
    [ModuleID] INT NOT NULL DEFAULT 0,
    [VersionStart] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [VersionEnd] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Status] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUpdatedID] INT NOT NULL DEFAULT 0,
    [LastUpdatedDate] DATETIME NULL
)
GO
-- Data transfer jobs (clsDT_Job): a job's steps (DT_Action, run in SequenceNo order); Action holds EnumActionType and TransferType EnumTransferType, named by the Enum column of DT_ActionType and DT_TransferType.
CREATE TABLE [DT_Job] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [DT_Action] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Action] INT NOT NULL DEFAULT 0,
    [SourceDirectory] NVARCHAR(255) NULL,
    [SourceFile] NVARCHAR(255) NULL,
    [TargetDirectory] NVARCHAR(255) NULL,
    [TargetFile] NVARCHAR(255) NULL,
    [SequenceNo] INT NOT NULL DEFAULT 0,
    [IPAddress] NVARCHAR(255) NULL,
    [PortNo] INT NOT NULL DEFAULT 0,
    [UseSSLEncryption] INT NOT NULL DEFAULT 0,
    [Username] NVARCHAR(255) NULL,
    [Password] NVARCHAR(255) NULL,
    [TransferType] INT NOT NULL DEFAULT 0,
    [JobID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [DT_ActionType] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Description] NVARCHAR(MAX) NULL,
    [Enum] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [Code] NVARCHAR(255) NULL
)
GO
CREATE TABLE [DT_TransferType] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [Enum] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1
)
GO
INSERT INTO [DT_ActionType] ([Code], [Description], [Enum], [Active]) VALUES ('FTP_UPLOAD', 'FTP Upload', 1, 1),
    ('FTP_DOWNLOAD', 'FTP Download', 2, 1),
    ('FTP_FILE_DELETE', 'FTP File Delete', 3, 1),
    ('EMAIL_GETEMAIL', 'Email GetEmail', 4, 1),
    ('EMAIL_SENDEMAIL', 'Email SendEmail', 5, 1),
    ('FILE_ZIP', 'File Zip', 6, 1),
    ('FILE_UNZIP', 'File Unzip', 7, 1),
    ('FILE_COPY', 'File Copy', 8, 1),
    ('FILE_MOVE', 'File Move', 9, 1),
    ('FILE_DELETE', 'File Delete', 10, 1),
    ('FOLDER_CREATE', 'Folder Create', 11, 1),
    ('FOLDER_DELETE', 'Folder Delete', 12, 1),
    ('WEBSERVICES_POST', 'WebServices Post', 13, 1),
    ('WEBSERVICES_GET', 'WebServices Get', 14, 1),
    ('FTP_FOLDER_DELETE', 'FTP Folder Delete', 15, 1),
    ('FTP_FILE_MOVE', 'FTP File Move', 16, 1),
    ('FTP_FOLDER_MOVE', 'FTP Folder Move', 17, 1),
    ('FTP_FOLDER_CREATE', 'FTP Folder Create', 18, 1),
    ('FILE_EXECUTE', 'File Execute', 19, 1),
    ('EMAIL_EXTRACTATTACHMENT', 'Email ExtractAttachment', 20, 1),
    ('FTP_DOWNLOAD_AND_REMOVE', 'FTP Download and Remove', 21, 1),
    ('FTP_UPLOAD_AND_SAVE', 'FTP Upload and Save', 22, 1)
GO
INSERT INTO [DT_TransferType] ([Code], [Description], [Enum], [Active]) VALUES ('LOCAL_PC', 'Local PC', 0, 1),
    ('FTP', 'FTP', 1, 1),
    ('WINDOWSNETWORK', 'WindowsNetwork', 2, 1),
    ('EMAIL', 'Email', 3, 1),
    ('WEBSERVICES', 'WebServices', 4, 1),
    ('DROPBOX', 'Dropbox', 5, 1),
    ('GOOGLEDRIVE', 'GoogleDrive', 6, 1)
GO
-- The e-mail queue's addresses of each line with their own status, and its lines' attachments.
CREATE TABLE [EmailLogLineAddress] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EmailAddress] NVARCHAR(255) NULL,
    [EmailLogLineID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [EmailLogLinesAttachment] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [EmaiLlogLinesID] INT NOT NULL DEFAULT 0,
    [FileName] NVARCHAR(255) NULL,
    [FileSzie] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Attachment] VARBINARY(MAX) NULL
)
GO
-- The report format a form or report prints with, by system module and report item (clsFormsReportFormat).
CREATE TABLE [FormsReportFormat] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SystemModuleID] INT NOT NULL DEFAULT 0,
    [ReportItemID] INT NOT NULL DEFAULT 0,
    [UseReportFormatID] INT NOT NULL DEFAULT 0,
    [DWZFormID] INT NOT NULL DEFAULT 0,
    [DefaultOutputTypeID] INT NOT NULL DEFAULT 0,
    [FormOverrideID] INT NOT NULL DEFAULT 0,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [UpdatedByID] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [DateUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- Function groups (ICS_Security): a user group holds function groups, a function group holds functions.
CREATE TABLE [FunctionGroup] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(100) NOT NULL DEFAULT '',
    [Description] NVARCHAR(255) NULL
)
GO
-- Help text of a screen's controls (clsHelpText), the product's and the client's own.
CREATE TABLE [HelpText] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ControlName] NVARCHAR(255) NULL,
    [icsDefault] NVARCHAR(255) NULL,
    [icsClientSpecific] NVARCHAR(255) NULL,
    [CustomisedByClient] NVARCHAR(255) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- Images stored against a record (clsImageStore) and signatures captured for a document (clsSignatureImage).
CREATE TABLE [ImageStore] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ImageContent] VARBINARY(MAX) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SignatureImage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ImageContent] VARBINARY(MAX) NULL,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ReferenceTypeEnum] INT NOT NULL DEFAULT 0,
    [InvoiceID] INT NOT NULL DEFAULT 0
)
GO
-- Import mappings (clsImportMapping): a saved mapping of an import file's columns, by type and reference.
CREATE TABLE [ImportMapping] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [MappingType] INT NOT NULL DEFAULT 0,
    [MappingData] NVARCHAR(MAX) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [Numfield1] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Flagfield1] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [CreatedDate] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdatedDate] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0
)
GO
-- Sign-ins (clsLoginAudit): who signed in from which machine and version, and when they signed out.
CREATE TABLE [LoginAudit] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LogoutTime] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [IPAddress] NVARCHAR(255) NULL,
    [MachineName] NVARCHAR(255) NULL,
    [LoginTime] DATETIME NULL,
    [VersionNumber] NVARCHAR(255) NULL
)
GO
-- The menu tree (clsMenuStructure): each item's parent, position, level and type.
CREATE TABLE [MenuStructure] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [MenuName] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [SortingPosition] INT NOT NULL DEFAULT 0,
    [ParentID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastNTUserName] NVARCHAR(255) NULL,
    [LastUpdatedID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [SuperUserOnly] INT NOT NULL DEFAULT 0,
    [Level] INT NOT NULL DEFAULT 0,
    [MenuItemTypeEnum] INT NOT NULL DEFAULT 0,
    [CustomDocumentID] INT NOT NULL DEFAULT 0,
    [CustomCreatedByID] INT NOT NULL DEFAULT 0,
    [CustomDateCreated] DATETIME NULL,
    [CustomUpdatedByID] INT NOT NULL DEFAULT 0,
    [CustomDateUpdated] DATETIME NULL,
    [SearchField1Text] NVARCHAR(MAX) NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- Opening times of a sender or receiver (clsOpenTimes) from a day and time to a day and time.
CREATE TABLE [OpenTimes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Type] INT NOT NULL DEFAULT 0,
    [SenderReceiverID] INT NOT NULL DEFAULT 0,
    [StartDayEnum] INT NOT NULL DEFAULT 0,
    [StartTime] DATETIME NULL,
    [StartDayID] INT NOT NULL DEFAULT 0,
    [EndDayEnum] INT NOT NULL DEFAULT 0,
    [EndTime] DATETIME NULL,
    [EndDayID] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(MAX) NULL,
    [StartDayCode] NVARCHAR(255) NULL,
    [EndDayCode] NVARCHAR(255) NULL
)
GO
-- Parameter descriptions (ManageParameters): a parameter list's header and the meaning of each of its fields.
CREATE TABLE [ParamDescHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ParamName] NVARCHAR(100) NOT NULL DEFAULT '',
    [Description] NVARCHAR(255) NULL,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
CREATE TABLE [ParamDescField] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ParamDescHeaderID] INT NOT NULL DEFAULT 0,
    [FieldType] NVARCHAR(50) NULL,
    [FieldCounter] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(255) NULL,
    [RefParamID] INT NOT NULL DEFAULT 0,
    [RefNonParamID] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
-- Print requests queued for the print server (clsPrintRequest), and reprints with their reason (clsRePrintAuditLog).
CREATE TABLE [PrintRequest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DocumentID] INT NOT NULL DEFAULT 0,
    [DocumentType] INT NOT NULL DEFAULT 0,
    [RequestDate] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [PrinterID] INT NOT NULL DEFAULT 0,
    [PrinterAreaID] INT NOT NULL DEFAULT 0,
    [Copies] INT NOT NULL DEFAULT 0,
    [LastUpdatedBy] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [RePrintAuditLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReportItem] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ReprintReasonID] INT NOT NULL DEFAULT 0,
    [ManualReason] NVARCHAR(255) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [AuthorisationUserID] INT NOT NULL DEFAULT 0,
    [PrintWhen] DATETIME NULL,
    [PrintCount] INT NOT NULL DEFAULT 0
)
GO
-- Release notes (clsReleaseNote) of each change.
CREATE TABLE [ReleaseNotes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TFSChangeSetID] INT NOT NULL DEFAULT 0,
    [DeveloperText] NVARCHAR(MAX) NULL,
    [ClientText] NVARCHAR(MAX) NULL,
    [clientprefs] NVARCHAR(MAX) NULL,
    [ChangeDate] DATETIME NULL,
    [VersionNo] NVARCHAR(255) NULL,
    [ModuleName] NVARCHAR(255) NULL,
    [UserName] NVARCHAR(255) NULL,
    [Screen] NVARCHAR(255) NULL,
    [Bug] INT NOT NULL DEFAULT 0,
    [QANotes] NVARCHAR(MAX) NULL,
    [LPTaskURL] NVARCHAR(255) NULL,
    [ICSSupportNo] NVARCHAR(255) NULL
)
GO
-- Saved selections (clsSelectionHeader) and their field values (clsSelectionDetail).
CREATE TABLE [SelectionHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ProgramsReference] NVARCHAR(255) NULL,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [SelectionDetail] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SelectionHeaderID] INT NOT NULL DEFAULT 0,
    [ProgramsFieldName] NVARCHAR(255) NULL,
    [FieldDescription] NVARCHAR(MAX) NULL,
    [Value1] NVARCHAR(255) NULL,
    [Value2] NVARCHAR(255) NULL,
    [Value3] NVARCHAR(255) NULL,
    [Value4] NVARCHAR(255) NULL,
    [Value5] NVARCHAR(255) NULL,
    [Value6] NVARCHAR(255) NULL,
    [SelectionType] NVARCHAR(255) NULL,
    [Value1ID] INT NOT NULL DEFAULT 0,
    [Value2ID] INT NOT NULL DEFAULT 0,
    [Value3ID] INT NOT NULL DEFAULT 0,
    [Value4ID] INT NOT NULL DEFAULT 0,
    [Value5ID] INT NOT NULL DEFAULT 0,
    [Value6ID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SysMessage] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
-- The SMS log's lines: one message sent to one telephone number, with the gateway's message ID.
CREATE TABLE [SMSLogLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LastUpdated] DATETIME NULL,
    [StatusID] INT NOT NULL DEFAULT 0,
    [ExternalMessageID] NVARCHAR(MAX) NULL,
    [ErrorMessage] NVARCHAR(MAX) NULL,
    [SMSLogID] INT NOT NULL DEFAULT 0,
    [TelephoneNo] NVARCHAR(255) NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [AttemptNumber] INT NOT NULL DEFAULT 0
)
GO
-- SQL triggers kept in the database (clsSQL_Triggers).
CREATE TABLE [SQL_Triggers] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [SQL_Statement] NVARCHAR(MAX) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [DateEntered] DATETIME NULL,
    [ReleaseFromBase] INT NOT NULL DEFAULT 0,
    [ReleaseFromCustomerHere] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
-- Support notes' activity periods (clsSupportActivityHistory).
CREATE TABLE [SupportActivityHistory] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SupportNoteID] INT NOT NULL DEFAULT 0,
    [StartDate] DATETIME NULL,
    [EndDate] DATETIME NULL,
    [StatusChangedByID] INT NOT NULL DEFAULT 0
)
GO
-- Scheduled data syncs between databases (clsSYN_*): the databases, the jobs, their schedules, each run's log and the records it sent.
CREATE TABLE [SYN_Database] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [DBServerAddress] NVARCHAR(255) NULL,
    [DBServerPortNo] NVARCHAR(255) NULL,
    [DBName] NVARCHAR(255) NULL,
    [DBUserName] NVARCHAR(255) NULL,
    [DBUserPassword] NVARCHAR(255) NULL,
    [DatabaseGroupID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SYN_Job] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [DBReferenceTypeID] INT NOT NULL DEFAULT 0,
    [DBReferenceID] INT NOT NULL DEFAULT 0,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [SQLStatement] NVARCHAR(MAX) NULL,
    [Notes] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SYN_Schedule] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [JobID] INT NOT NULL DEFAULT 0,
    [StartDateTime] DATETIME NULL,
    [EndDateTime] DATETIME NULL,
    [FrequencyTypeID] INT NOT NULL DEFAULT 0,
    [Frequency] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UserID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SYN_JobLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JobID] INT NOT NULL DEFAULT 0,
    [ScheduleID] INT NOT NULL DEFAULT 0,
    [DatabaseID] INT NOT NULL DEFAULT 0,
    [StartDateTime] DATETIME NULL,
    [EndDateTime] DATETIME NULL,
    [RecordCount] INT NOT NULL DEFAULT 0,
    [Successful] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [SYN_Records] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [JogLogID] INT NOT NULL DEFAULT 0,
    [ReferenceTypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [SyncDateTime] DATETIME NULL
)
GO
-- Sync: the fix scripts run at the sites, each sync's log, and the last GUID got and posted per class and warehouse (clsSyncLogStatus).
CREATE TABLE [SyncFixScripts] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [LastExecuted] DATETIME NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID(),
    [Name] NVARCHAR(255) NULL,
    [SQLStatement] NVARCHAR(MAX) NULL,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [SyncLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SyncConfigID] INT NOT NULL DEFAULT 0,
    [SyncDateTime] DATETIME NULL,
    [Result] INT NOT NULL DEFAULT 0,
    [RecordsUpdated] INT NOT NULL DEFAULT 0,
    [Message] NVARCHAR(MAX) NULL,
    [LastSyncDateTime] DATETIME NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
CREATE TABLE [SyncLogStatus] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ClassName] NVARCHAR(255) NULL,
    [LastGetSyncGUID] UNIQUEIDENTIFIER NULL,
    [WarehouseID] INT NOT NULL DEFAULT 0,
    [SyncStatus] INT NOT NULL DEFAULT 0,
    [LastPostSyncGUID] UNIQUEIDENTIFIER NULL,
    [SyncConfigID] INT NOT NULL DEFAULT 0,
    [SyncRequestDateTime] DATETIMEOFFSET NULL,
    [LastGetSyncDateTime] DATETIMEOFFSET NULL,
    [LastPostSyncDateTime] DATETIMEOFFSET NULL,
    [GUID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID()
)
GO
-- The task scheduler's automated tests (clsTaskSchedulerTestConfiguration).
CREATE TABLE [SYS_TaskScheduleAutomatedTestConfiguration] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TestName] NVARCHAR(255) NULL,
    [XMLSettingsFileName] NVARCHAR(255) NULL,
    [Database] NVARCHAR(255) NULL,
    [SchedulerInstance] NVARCHAR(255) NULL,
    [TaskName] NVARCHAR(255) NULL,
    [ClassName] NVARCHAR(255) NULL,
    [InputFilePath] NVARCHAR(255) NULL,
    [OutputFilePath] NVARCHAR(255) NULL,
    [CompareOutputFilePath] NVARCHAR(255) NULL,
    [ClientName] NVARCHAR(255) NULL,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
-- Task runs (clsTaskHeader) with their exceptions, the actions queued for tasks, and the column mappings of an imported file by task and principal.
CREATE TABLE [TaskHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TaskTypeID] INT NOT NULL DEFAULT 0,
    [TaskScheduleID] INT NOT NULL DEFAULT 0,
    [ProcessStart] DATETIME NULL,
    [ProcessEnd] DATETIME NULL,
    [FileName] NVARCHAR(255) NULL,
    [Processed] INT NOT NULL DEFAULT 0,
    [Exceptions] INT NOT NULL DEFAULT 0,
    [Warnings] INT NOT NULL DEFAULT 0,
    [Report] NVARCHAR(255) NULL,
    [StatusID] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TaskException] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TaskHeaderID] INT NOT NULL DEFAULT 0,
    [FileLineNo] INT NOT NULL DEFAULT 0,
    [Exception] NVARCHAR(255) NULL
)
GO
CREATE TABLE [TaskActions] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ActionType] INT NOT NULL DEFAULT 0,
    [ReferenceType] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [Status] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [ProcessedDate] DATETIME NULL,
    [Notes] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [TaskColumnMappingHeader] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ScheduledTaskID] INT NOT NULL DEFAULT 0,
    [PrincipalID] INT NOT NULL DEFAULT 0,
    [FileFormat] NVARCHAR(255) NULL,
    [CreatedDate] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [LastUpdatedByID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [TaskColumnMapping] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [HeaderID] INT NOT NULL DEFAULT 0,
    [ColumnID] INT NOT NULL DEFAULT 0,
    [ColumnIn] NVARCHAR(255) NULL
)
GO
-- Third-party documents (invoices received from others) and their lines.
CREATE TABLE [ThirdPartyDocument] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [DocumentStorageCatID] INT NOT NULL DEFAULT 0,
    [InvoiceNumber] NVARCHAR(255) NULL,
    [InvoiceDate] DATETIME NULL,
    [OurDocReferenceType] INT NOT NULL DEFAULT 0,
    [OurDocReferenceID] INT NOT NULL DEFAULT 0,
    [OurDebtorID] INT NOT NULL DEFAULT 0,
    [Warehouse] NVARCHAR(255) NULL,
    [BillToAccount] NVARCHAR(255) NULL,
    [Carrier] NVARCHAR(255) NULL,
    [OrderNumber] NVARCHAR(255) NULL,
    [SalesRep] NVARCHAR(255) NULL,
    [PaymentTerms] NVARCHAR(255) NULL,
    [DueDateText] NVARCHAR(MAX) NULL,
    [BillToName] NVARCHAR(255) NULL,
    [BillToAddressID] INT NOT NULL DEFAULT 0,
    [BillToContactName] NVARCHAR(255) NULL,
    [BillToTelephoneNo] NVARCHAR(255) NULL,
    [DestinationName] NVARCHAR(255) NULL,
    [DestinationAddressID] INT NOT NULL DEFAULT 0,
    [HeaderNote] NVARCHAR(MAX) NULL,
    [FooterNote] NVARCHAR(MAX) NULL,
    [CreatePDF] INT NOT NULL DEFAULT 0,
    [LinkedToDocReference] INT NOT NULL DEFAULT 0,
    [Currency] NVARCHAR(255) NULL,
    [DiscountPercent] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [DiscountTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [DateCreated] DATETIME NULL
)
GO
CREATE TABLE [ThirdPartyDocumentLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ThirdPartyDocumentID] INT NOT NULL DEFAULT 0,
    [ProductNumber] NVARCHAR(255) NULL,
    [ProductDescription] NVARCHAR(MAX) NULL,
    [ProductWarehouse] NVARCHAR(255) NULL,
    [Quantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [UnitOfMeasure] NVARCHAR(255) NULL,
    [UnitPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [PriceUOM] NVARCHAR(255) NULL,
    [DiscountPercent] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [SubTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TaxTotal] DECIMAL(18,4) NOT NULL DEFAULT 0,
    [TotalAmount] DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- Users' preferences: colours and menu delay (clsUserPreferences), the printer of each report item (clsUserPrinterPreferences), and the work centres a user may work in (clsUserWorkCentre).
CREATE TABLE [UserPreferences] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UserID] INT NOT NULL DEFAULT 0,
    [ColourString] NVARCHAR(255) NULL,
    [MenuHoverDelay] INT NOT NULL DEFAULT 0,
    [UseMenuHoverDelay] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [UserPrinterPreferences] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UserID] INT NOT NULL DEFAULT 0,
    [ReportItemID] INT NOT NULL DEFAULT 0,
    [Destination] INT NOT NULL DEFAULT 0,
    [PrinterName] NVARCHAR(255) NULL
)
GO
CREATE TABLE [UserWorkCentre] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UserID] INT NOT NULL DEFAULT 0,
    [WorkCentreID] INT NOT NULL DEFAULT 0,
    [AllowViewJobs] INT NOT NULL DEFAULT 0,
    [AllowCompleteJobs] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0
)
GO
-- Web users of the customer portal (clsWebUser) and their password reset requests.
CREATE TABLE [WebUser] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UserName] NVARCHAR(255) NULL,
    [Password] NVARCHAR(255) NULL,
    [DisplayName] NVARCHAR(255) NULL,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [HidePricing] INT NOT NULL DEFAULT 0,
    [ViewUserOwnConsignment] INT NOT NULL DEFAULT 0,
    [ConsignPrefixID] INT NOT NULL DEFAULT 0,
    [ReadOnlyWMS] INT NOT NULL DEFAULT 0,
    [ReadOnlyTMS] INT NOT NULL DEFAULT 0,
    [AllowAddressEdit] INT NOT NULL DEFAULT 0,
    [FunctionGroupID] INT NOT NULL DEFAULT 0,
    [FailedLoginAttempts] INT NOT NULL DEFAULT 0,
    [ShowOnlyLinkedReceiversFlag] INT NOT NULL DEFAULT 0,
    [ShowChildRecords] INT NOT NULL DEFAULT 0,
    [ReadOnlyIMS] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [WebUserPasswordRequest] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WebUserID] INT NOT NULL DEFAULT 0,
    [RequestID] UNIQUEIDENTIFIER NULL,
    [RequestDateTime] DATETIME NULL,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
-- Widgets (clsWidget) and their lines.
CREATE TABLE [Widget] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [Active] INT NOT NULL DEFAULT 0,
    [EnteredByID] INT NOT NULL DEFAULT 0,
    [DateEntered] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL
)
GO
CREATE TABLE [WidgetLine] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [WidgetID] INT NOT NULL DEFAULT 0,
    [Textifled1] NVARCHAR(MAX) NULL,
    [ProductID] INT NOT NULL DEFAULT 0
)
GO
-- System notes (cls_SystemNotes) against a record, and screen texts (SysData).
CREATE TABLE [SystemNotes] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [TypeID] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [EnteredDate] DATETIME NULL,
    [RequiredDate] DATETIME NULL,
    [CompletedDate] DATETIME NULL,
    [ItemDesc] NVARCHAR(255) NULL,
    [ItemDetail] NVARCHAR(MAX) NULL,
    [UserID] INT NOT NULL DEFAULT 0,
    [StatusID] INT NOT NULL DEFAULT 0,
    [LastUpdatedByUserID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UserDef1] NVARCHAR(255) NULL,
    [UserDef2] NVARCHAR(255) NULL,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
CREATE TABLE [SysData] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FormName] NVARCHAR(255) NULL,
    [ObjectName] NVARCHAR(255) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [LastUpdated] DATETIME NULL,
    [LastUserID] INT NOT NULL DEFAULT 0,
    [IsModified] INT NOT NULL DEFAULT 0,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
-- Errors logged by the programs (cls_Error), and users' saved grid layouts (clsGridLayouts: a new row takes its ID from the identity).
CREATE TABLE [ErrorLog] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UserID] INT NOT NULL DEFAULT 0,
    [LogWhen] DATETIME NULL,
    [ErrorMsg] NVARCHAR(255) NULL,
    [Source] NVARCHAR(255) NULL,
    [GUID] UNIQUEIDENTIFIER NULL
)
GO
CREATE TABLE [GridLayouts] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [UniqueViewName] NVARCHAR(255) NULL,
    [Layout] NVARCHAR(MAX) NULL,
    [UserCode] NVARCHAR(255) NULL,
    [Department] NVARCHAR(255) NULL,
    [FormName] NVARCHAR(255) NULL,
    [GridName] NVARCHAR(255) NULL
)
GO
-- Mail-merge statements (clsMailMerge): the fields a mail template merges for a document; the
-- EXPORT_MAILING_TYPE parameter names its statement in TextField1, and the run appends " WHERE [ID] = <document>".
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('MAILMERGE_CRM_NOTES',
    'SELECT * FROM (SELECT N.[ID], N.[TxnNo], N.[TxnDate], N.[Contact], N.[Reference], N.[Detail], N.[FollowupDate], N.[NextDueDate], ISNULL(A.[Name], '''') AS [AssignedTo], ISNULL(M.[Name], '''') AS [Manager] FROM [CRM_Notes] N LEFT JOIN [User] A ON A.[ID] = N.[AssignedToUserID] LEFT JOIN [User] M ON M.[ID] = N.[ManagerID]) AS [CRM_Notes]',
    'CRM note mail merge')
GO
-- The grid of a purchase order's lab tests (clsPurchaseOrderLabTest), which its printout lays out. -- shared with orders
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('grdPurchaseOrder_LabTest',
    'SELECT T.[ID], T.[PurchaseOrderLineID], T.[TestID], ISNULL(P.[Code], '''') AS [TestCode], ISNULL(P.[ShortDescription], '''') AS [TestDesc], T.[QtyOrdered], T.[QtyReceived], T.[UnitCost], T.[ExtCost], T.[TaxID], T.[TaxAmount], T.[LineTotal], T.[Notes] FROM [PurchaseOrderLabTest] T INNER JOIN [PurchaseOrderLine] POL ON POL.[ID] = T.[PurchaseOrderLineID] LEFT JOIN [Product] P ON P.[ID] = T.[TestID] WHERE POL.[PurchaseOrderID] = %PurchaseOrderID%',
    'Purchase order lab tests')
GO
-- The e-mail log header's status from its lines' statuses (EMAILLOGDETAIL_STATUS NumField1: 1 sent, 2 resent,
-- 6 completed by hand, 9 cancelled are done; 4 pending, 7 created, 8 web pending, 11 scheduled are waiting;
-- 3 resend failed, 5 send failed, 10 build failed have failed). Every line done gives Complete (EMAILLOG_STATUS 3);
-- every line waiting, or no line, Pending (1); some waiting and some not, In progress (2); every line failed,
-- Fail (4); done and failed lines only, Incomplete (5).
CREATE PROCEDURE [dbo].[UpdateEmailLogHeaderStatus] @EmailLogHeaderID INT
AS
BEGIN
    UPDATE [EmailLogHeader]
    SET [StatusID] = ISNULL((SELECT TOP 1 [HS].[ID] FROM [Param] [HS]
                             WHERE [HS].[Param] = 'EMAILLOG_STATUS'
                               AND [HS].[NumField1] = (SELECT CASE
                                      WHEN COUNT(*) = 0 THEN 1
                                      WHEN SUM(CASE WHEN [LS].[NumField1] IN (1, 2, 6, 9) THEN 1 ELSE 0 END) = COUNT(*) THEN 3
                                      WHEN SUM(CASE WHEN [LS].[NumField1] IN (4, 7, 8, 11) THEN 1 ELSE 0 END) = COUNT(*) THEN 1
                                      WHEN SUM(CASE WHEN [LS].[NumField1] IN (4, 7, 8, 11) THEN 1 ELSE 0 END) > 0 THEN 2
                                      WHEN SUM(CASE WHEN [LS].[NumField1] IN (3, 5, 10) THEN 1 ELSE 0 END) = COUNT(*) THEN 4
                                      ELSE 5 END
                                   FROM [EmailLogLines] [L]
                                   LEFT JOIN [Param] [LS] ON [LS].[ID] = [L].[StatusID]
                                   WHERE [L].[HeaderID] = @EmailLogHeaderID)
                             ORDER BY [HS].[ID]), [StatusID]),
        [LastUpdated] = GETDATE()
    WHERE [ID] = @EmailLogHeaderID
END
GO
-- The same for the header of one e-mail log line.
CREATE PROCEDURE [dbo].[UpdateEmailLogHeaderStatus_ByLineID] @EmailLogLineID INT
AS
BEGIN
    DECLARE @EmailLogHeaderID INT
    SELECT @EmailLogHeaderID = [HeaderID] FROM [EmailLogLines] WHERE [ID] = @EmailLogLineID
    EXEC [dbo].[UpdateEmailLogHeaderStatus] @EmailLogHeaderID
END
GO
-- Client preferences' saved defaults (frmClientPrefValuesListing runs it as it opens): a default taken from a
-- parameter list (the CLIENT_PREFERENCES_FIELDS row's TextField1, no reference table in NumField2) gets that
-- parameter's code and description again; one whose parameter is gone keeps its ID with no code, which the
-- listing's "invalid entries only" shows.
CREATE PROCEDURE [dbo].[PopulateClientPrefDefaultDesc]
AS
BEGIN
    UPDATE [ClientPreferences]
    SET [DefaultCode] = (SELECT [D].[Code] FROM [Param] [D] INNER JOIN [Param] [F] ON [F].[Param] = 'CLIENT_PREFERENCES_FIELDS' AND [F].[Code] = [ClientPreferences].[FieldName]
                         WHERE [D].[ID] = [ClientPreferences].[DefaultID] AND [D].[Param] = [F].[TextField1]),
        [DefaultDesc] = (SELECT [D].[Description] FROM [Param] [D] INNER JOIN [Param] [F] ON [F].[Param] = 'CLIENT_PREFERENCES_FIELDS' AND [F].[Code] = [ClientPreferences].[FieldName]
                         WHERE [D].[ID] = [ClientPreferences].[DefaultID] AND [D].[Param] = [F].[TextField1])
    WHERE [DefaultID] > 0
      AND EXISTS (SELECT 1 FROM [Param] [F] WHERE [F].[Param] = 'CLIENT_PREFERENCES_FIELDS' AND [F].[Code] = [ClientPreferences].[FieldName] AND ISNULL([F].[NumField2], 0) = 0)
END
GO
-- The listings of client preferences: each field's saved default (frmClientPrefValuesListing, which narrows
-- it by DefaultID and DefaultCode), and the preference groups (frmClientPreferencesListing, whose Edit opens
-- the group from its first column, ID, and its Description).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmClientPrefValuesListing',
    'SELECT CP.[ID], ISNULL(GRP.[Description], '''') AS [GroupName], CP.[FieldName], ISNULL(P.[Description], '''') AS [Description], ISNULL(P.[TextField1], '''') AS [ParamName], CP.[DefaultID], CP.[DefaultCode], CP.[DefaultDesc], CP.[Hide], CP.[Mandatory], CP.[LastUpdated] FROM [ClientPreferences] CP LEFT JOIN [Param] P ON P.[Param] = ''CLIENT_PREFERENCES_FIELDS'' AND P.[Code] = CP.[FieldName] LEFT JOIN [Param] GRP ON GRP.[Param] = ''CLIENT_PREFERENCES_GROUPNAME'' AND GRP.[ID] = CP.[GroupNameID]',
    '[GroupName], [Description]', 'Client preference values')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [Search_IsDefault]) VALUES
    ('frmClientPrefValuesListing', 'ID', 'ID', 0, 0, 0),
    ('frmClientPrefValuesListing', 'GroupName', 'Group', 1, 120, 0),
    ('frmClientPrefValuesListing', 'Description', 'Preference', 2, 200, 1),
    ('frmClientPrefValuesListing', 'DefaultID', 'Default ID', 3, 70, 0),
    ('frmClientPrefValuesListing', 'DefaultCode', 'Default Code', 4, 100, 0),
    ('frmClientPrefValuesListing', 'DefaultDesc', 'Default Description', 5, 200, 0)
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmClientPreferencesListing',
    'SELECT GRP.[ID], GRP.[Code], GRP.[Description], (SELECT COUNT(*) FROM [Param] P WHERE P.[Param] = ''CLIENT_PREFERENCES_FIELDS'' AND P.[NumField1] = GRP.[ID] AND P.[Active] = 1) AS [Fields] FROM [Param] GRP WHERE GRP.[Param] = ''CLIENT_PREFERENCES_GROUPNAME''',
    '[Description]', 'Client preferences')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [Search_IsDefault]) VALUES
    ('frmClientPreferencesListing', 'ID', 'ID', 0, 0, 0),
    ('frmClientPreferencesListing', 'Code', 'Code', 1, 120, 1),
    ('frmClientPreferencesListing', 'Description', 'Description', 2, 250, 0),
    ('frmClientPreferencesListing', 'Fields', 'Fields', 3, 60, 0)
GO
-- ---- (slips-a) the listings as list boxes: frmClientPreferencesListing in select mode (frmClientPreferencesListbox)
-- and frmClientPrefValuesListing in list box mode (frmClientPrefValuesListbox) list the same rows as their listings ----
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title])
    SELECT REPLACE([Name], 'Listing', 'Listbox'), [SQL_Statement], [Order_By], [Title] FROM [SQL_Statements] WHERE [Name] IN ('frmClientPreferencesListing', 'frmClientPrefValuesListing')
GO
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [Search_IsDefault])
    SELECT REPLACE([Name], 'Listing', 'Listbox'), [DBFieldName], [HeaderText], [Position], [ColWidth], [Search_IsDefault] FROM [GridInfo] WHERE [Name] IN ('frmClientPreferencesListing', 'frmClientPrefValuesListing')
GO
-- Package labels printed on a production line and imported against their batch card (clsPackageDetailImport:
-- DocumentType 1 a batch card, ImportStatus 1 imported and waiting, 0 undone).
CREATE TABLE [WMS_PackageDetailImport] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [FinishedGoodID] INT NOT NULL DEFAULT 0,
    [LineID] INT NOT NULL DEFAULT 0,
    [SSCC] NVARCHAR(50) NULL,
    [ProductCode] NVARCHAR(50) NULL,
    [ManufacturingDate] DATETIME NULL,
    [UseByDate] DATETIME NULL,
    [SerialBatch] NVARCHAR(50) NULL,
    [Quantity] FLOAT NOT NULL DEFAULT 0,
    [UOMID] INT NOT NULL DEFAULT 0,
    [DateTimePrinted] DATETIME NULL,
    [DocumentID] INT NOT NULL DEFAULT 0,
    [DocumentType] INT NOT NULL DEFAULT 0,
    [ImportStatus] INT NOT NULL DEFAULT 0
)
GO
-- The batch card preferences that the package label import reads (clsDefaultValueVar "BATCH_CARD"): the work
-- centre whose batch cards take their labels from the import (AUTO_IMPORT_WORKCENTRE, its DefaultID the work centre).
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'BATCH_CARD', 'Batch cards')
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [LastUpdated])
    SELECT 'CLIENT_PREFERENCES_FIELDS', 'AUTO_IMPORT_WORKCENTRE', 'The work centre whose package labels are imported', [ID], GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'BATCH_CARD'
GO
CREATE TABLE [SenderReceiverDefault] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [SenderID] INT NOT NULL DEFAULT 0,
    [ReceiverID] INT NOT NULL DEFAULT 0,
    [DebtorID] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [ApplyConMinimumFlag] INT NOT NULL DEFAULT 0,
    [DoNotApplyConMinimumFlag] INT NOT NULL DEFAULT 0,
    [ApplyHandUnloadFlag] INT NOT NULL DEFAULT 0,
    [DoNotApplyHandUnloadFlag] INT NOT NULL DEFAULT 0,
    [MandatoryWeightFlag] INT NOT NULL DEFAULT 0,
    [MandatoryCubicFlag] INT NOT NULL DEFAULT 0,
    [ConsolidateInwardConsignments] INT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO
-- A warehouse's aisles (clsBinLocationByAisle, which appends " WHERE Aisle = n [AND WarehouseID = w]" or
-- " WHERE WarehouseID = w"): each aisle of the bin locations once, with its letter (aisle 1 is A).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('frmBinLocationsbyAisleListbox',
    'SELECT * FROM (SELECT DISTINCT B.[WarehouseID], B.[Aisle], CHAR(64 + B.[Aisle]) AS [AlphaAisleCode] FROM [WMS_BinLocation] B WHERE B.[Aisle] BETWEEN 1 AND 26) AS [Aisles]',
    'Aisles')
GO
-- Where an import template's column goes straight into a pricing table (clsImport: a template field's NumField9,
-- and NumField8 for quantity break pricing codes, name one of these by ID; CreateTemplateFromPricingCode finds
-- them by Code): TextField1 the table, TextField2 the field, NumField1 the enumDataType (1 text, 2 date, 3 number).
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [TextField2], [NumField1]) VALUES
    ('IMPORT_INTO_DIRECT_VALUES', 'ED.EffectiveDate', 'Effective date', 'PricingEffectiveDate', 'EffectiveDate', 2),
    ('IMPORT_INTO_DIRECT_VALUES', 'ED.EndDate', 'End date', 'PricingEffectiveDate', 'EndDate', 2),
    ('IMPORT_INTO_DIRECT_VALUES', 'ED.ReviewDate', 'Review date', 'PricingEffectiveDate', 'ReviewDate', 2),
    ('IMPORT_INTO_DIRECT_VALUES', 'ED.MaximumQtyType', 'Maximum quantity type', 'PricingEffectiveDate', 'MaximumQtyTypeEnum', 3),
    ('IMPORT_INTO_DIRECT_VALUES', 'ED.MaximumQty', 'Maximum quantity', 'PricingEffectiveDate', 'MaximumQty', 3),
    ('IMPORT_INTO_DIRECT_VALUES', 'ED.MinimumValue', 'Minimum value', 'PricingEffectiveDate', 'MinimumValue', 3),
    ('IMPORT_INTO_DIRECT_VALUES', 'ED.FixedValue', 'Fixed value', 'PricingEffectiveDate', 'FixedValue', 3),
    ('IMPORT_INTO_DIRECT_VALUES', 'QB.QtyFrom', 'Quantity from', 'PricingQuantityBreak', 'QtyFrom', 3),
    ('IMPORT_INTO_DIRECT_VALUES', 'QB.QtyTo', 'Quantity to', 'PricingQuantityBreak', 'QtyTo', 3),
    ('IMPORT_INTO_DIRECT_VALUES', 'QB.ValuePerUnit', 'Value per unit', 'PricingQuantityBreak', 'ValuePerUnit', 3),
    ('IMPORT_INTO_DIRECT_VALUES', 'QB.FixedValue', 'Fixed value (quantity break)', 'PricingQuantityBreak', 'FixedValue', 3)
GO
-- The kinds of column an import template's field holds (clsImport: a template field's NumField3 names one; NumField1 is
-- its enumImportTemplateColumnType): the pricing fields a template made from a pricing code adds, and the key columns of
-- its pricing tables.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'EFFECTIVEDATE', 'EffectiveDate', 1004), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'EXPIRYDATE', 'ExpiryDate', 1005), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'REVIEWDATE', 'ReviewDate', 1006),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'MAXIMUMQTYTYPE', 'MaximumQtyType', 1111), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'MAXIMUMQTY', 'MaximumQty', 1110), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'MINIMUMCHARGE', 'MinimumCharge', 1002),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'QTYBREAKNUMERICFROM', 'QtyBreakNumericFrom', 1009), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'QTYBREAKNUMERICTO', 'QtyBreakNumericTo', 1010), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'RATE_PER_UNIT', 'Rate Per Unit', 1100),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'RATE_FIXED_PRICE', 'Rate Fixed Price', 1101), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRODSTORAGELOCATIONTYPE', 'ProdStorageLocationType', 251), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRICINGCALCMETHOD', 'PricingCalcMethod', 1070),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'CARRIERCODE', 'CarrierCode', 25), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRICINGITEMCODE', 'PricingItemCode', 1042), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'CHARGETYPECODE', 'ChargeTypeCode', 16),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'CHARGEZONECODE', 'ChargeZoneCode', 1040), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'CREDITORCODE', 'CreditorCode', 20), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'CUSTOMERGROUPCODE', 'CustomerGroupCode', 14),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'DEBTORCODE', 'DebtorCode', 10), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'DRIVERCODE', 'DriverCode', 625), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'FLATORCUMULATIVE', 'FlatOrCumulative', 1011),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'FREIGHTTYPECODE', 'FreightTypeCode', 1085), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'DEPOTFROMCODE', 'DepotFromCode', 600), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'FROMDELIVERYZONECODE', 'FromDeliveryZoneCode', 1050),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRODUCTCODE', 'ProductCode', 100), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'LOADTYPECODE', 'LoadTypeCode', 610), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PACKAGETYPECODE', 'PackageTypeCode', 515),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRINCIPALCODE', 'PrincipalCode', 12), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'COMMODITYCODE', 'CommodityCode', 40), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRODUCTGROUPCODE', 'ProductGroupCode', 103),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRODUCTTYPECODE', 'ProductTypeCode', 105), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'PRODUCTSTYLECODE', 'ProductStyleCode', 107), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'SENDERRECEIVER', 'SenderReceiver', 54),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'TOPUDAREACODE', 'ToPUDAreaCode', 1030), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'RATECARD_RETURN_RECIPROCAL', 'Ratecard Return Reciprocal', 10009), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'ROUTECODE', 'RouteCode', 620),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'FROMPUDAREACODE', 'FromPUDAreaCode', 1020), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'SERVICECODE', 'ServiceCode', 510), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'SUBCONTRACTORZONECODE', 'SubcontractorZoneCode', 1065),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'SUBCONTRACTORCHARGEACCOUNT', 'SubcontractorChargeAccount', 1067), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'DEPOTTOCODE', 'DepotToCode', 605), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'TOTALCUBICRANGE', 'TotalCubicRange', 1080),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'TOTALITEMRANGE', 'TotalItemRange', 1082), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'TODELIVERYZONECODE', 'ToDeliveryZoneCode', 1060), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'SUBCONTRACTORCODE', 'SubcontractorCode', 30),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'TRANSPORTMODECODE', 'TransportModeCode', 1090), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'UNITOFMEASURECODE', 'UnitOfMeasureCode', 50), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'VALUEADDINGTYPE', 'ValueAddingType', 1012),
    ('IMPORT_TEMPLATE_COLUMN_TYPE', 'VEHICLETYPECODE', 'VehicleTypeCode', 615), ('IMPORT_TEMPLATE_COLUMN_TYPE', 'WAREHOUSECODE', 'WarehouseCode', 500)
GO
-- An import's destination (clsImport's enumImportGenDestinationType in NumField9): a template names its row in NumField1,
-- and the import takes only a template made for its own destination.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField9]) VALUES
    ('IMPORT_GENERAL_DESTINATION_TYPE', 'PRICING', 'Pricing', 1), ('IMPORT_GENERAL_DESTINATION_TYPE', 'DEBTOR', 'Customers', 20),
    ('IMPORT_GENERAL_DESTINATION_TYPE', 'CREDITOR', 'Suppliers', 30), ('IMPORT_GENERAL_DESTINATION_TYPE', 'IMS_PRODUCT', 'Inventory products', 40),
    ('IMPORT_GENERAL_DESTINATION_TYPE', 'WMS_PRODUCT', 'Warehouse products', 50), ('IMPORT_GENERAL_DESTINATION_TYPE', 'FUEL', 'Fuel transactions', 100),
    ('IMPORT_GENERAL_DESTINATION_TYPE', 'CREDITOR_INVOICE', 'Supplier invoices', 200), ('IMPORT_GENERAL_DESTINATION_TYPE', 'GL_BUDGET', 'GL budgets', 1000),
    ('IMPORT_GENERAL_DESTINATION_TYPE', 'GL_REVISED_BUDGET', 'GL revised budgets', 1001), ('IMPORT_GENERAL_DESTINATION_TYPE', 'GENERIC', 'Generic', 9999)
GO
-- More mail-merge statements, one for each kind of document the e-mail builders merge (clsEmailTemplate.GetEmailTemplate):
-- a support note (new, overdue and closed share it) with its customer and the user it is allocated to; a data
-- wizard report and form; the task schedule that sends customer order import exceptions; and a rejected customer
-- order's e-mail line (RefID the customer, NumField1 the product, TextField1 to 3 the order reference, customer
-- reference and file), which the run filters on EmailLogLines.ID.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('MAILMERGE_SUPPORT_NOTES',
    'SELECT * FROM (SELECT SN.[ID], SN.[TxnNo], SN.[TxnDate], SN.[Contact], SN.[ReportedBy], SN.[CustReference], SN.[NoteDescription], SN.[Detail], SN.[FixDetail], SN.[EstCompDate], SN.[CompletedDate], ISNULL(D.[DebtorNo], '''') AS [DebtorCode], ISNULL(D.[DebtorName], '''') AS [DebtorName], ISNULL(U.[Name], '''') AS [AllocatedTo] FROM [Support_Notes] SN LEFT JOIN [Debtor] D ON D.[ID] = SN.[DebtorID] LEFT JOIN [User] U ON U.[ID] = SN.[AllocatedToID]) AS [Support_Notes]',
    'Support note mail merge'),
    ('MAILMERGE_DATAWIZARD_REPORT',
    'SELECT * FROM (SELECT R.[ID], R.[Name], R.[Description], R.[ExportFileName], R.[ExportFilePath], R.[LastUpdated] FROM [DWZ_Report] R) AS [DWZ_Report]',
    'Data wizard report mail merge'),
    ('MAILMERGE_DATAWIZARD_FORM',
    'SELECT * FROM (SELECT F.[ID], F.[Code], F.[Name], F.[Description], F.[DateUpdated] FROM [DWZ_Form] F) AS [DWZ_Form]',
    'Data wizard form mail merge'),
    ('MAILMERGE_CO_IMPORT_EXCEPTIONS',
    'SELECT * FROM (SELECT T.[ID], T.[ScheduleName], T.[Description], T.[LastUpdated] FROM [TaskSchedule] T) AS [TaskSchedule]',
    'Customer order import exceptions mail merge'),
    ('MAILMERGE_REJECTED_CUSTOMER_ORDER',
    'SELECT EmailLogLines.[ID], EmailLogLines.[TextField1] AS [OrderReference], EmailLogLines.[TextField2] AS [CustomerReference], EmailLogLines.[TextField3] AS [FileName], ISNULL(Debtor.[DebtorNo], '''') AS [DebtorCode], ISNULL(Debtor.[DebtorName], '''') AS [DebtorName], ISNULL(Product.[Code], '''') AS [ProductCode], ISNULL(Product.[LongDescription], '''') AS [ProductDesc] FROM [EmailLogLines] LEFT JOIN [Debtor] ON Debtor.[ID] = EmailLogLines.[RefID] LEFT JOIN [Product] ON Product.[ID] = EmailLogLines.[NumField1]',
    'Rejected customer order mail merge')
GO
-- The finance, purchasing and transport documents' mail merges: an invoice or credit note (the run fills the
-- customer's %DebtorID%, default phone and fax, and the company fields, and filters on [fms_invoiceheader].[ID]),
-- a customer's statement (filtered on [Debtor].[ID]), a purchase order, and a consignment (%ConsignmentID% filled,
-- filtered on [TMS_Consignment].[ID]).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('MAILMERGE_INVOICE',
    'SELECT [fms_invoiceheader].[ID], [fms_invoiceheader].[InvoiceNo], [fms_invoiceheader].[DateField1] AS [InvoiceDate], [fms_invoiceheader].[SubTotal], [fms_invoiceheader].[TotalTax], [fms_invoiceheader].[TotalAmount], ISNULL([Debtor].[DebtorNo], '''') AS [DebtorCode], ISNULL([Debtor].[DebtorName], '''') AS [DebtorName], ''%Get_Default_Telephone_Nbr%'' AS [DebtorTelephone], ''%Get_Default_Fax_Nbr%'' AS [DebtorFax], ''%CompanyName%'' AS [CompanyName], ''%SystemAuthorName%'' AS [AuthorName] FROM [fms_invoiceheader] LEFT JOIN [Debtor] ON [Debtor].[ID] = %DebtorID%',
    'Invoice mail merge'),
    ('MAILMERGE_DEBTOR_STATEMENT',
    'SELECT [Debtor].[ID], [Debtor].[DebtorNo], [Debtor].[DebtorName], [Debtor].[CurrentBalance], ''%Get_Default_Telephone_Nbr%'' AS [DebtorTelephone], ''%CompanyName%'' AS [CompanyName], ''%SystemAuthorName%'' AS [AuthorName] FROM [Debtor]',
    'Customer statement mail merge'),
    ('MAILMERGE_PURCHASE_ORDER',
    'SELECT * FROM (SELECT PO.[ID], PO.[OrderNo], PO.[OrderDate], PO.[DateWanted], PO.[Reference], PO.[SupplierName], PO.[SupplierContact], PO.[ReceiverName], PO.[TotalAmount], ISNULL(U.[Name], '''') AS [EnteredBy] FROM [PurchaseOrder] PO LEFT JOIN [User] U ON U.[ID] = PO.[EnteredByID]) AS [PurchaseOrder]',
    'Purchase order mail merge'),
    ('MAILMERGE_CONSIGNMENT',
    'SELECT * FROM (SELECT C.[ID], C.[Consignment_Number], C.[Consignment_Reference], C.[Consignment_Date], C.[CustomerReference], C.[SenderName], C.[ReceiverName], C.[ReceiverContactName], C.[DeliveryDate], ISNULL(D.[DebtorNo], '''') AS [DebtorCode], ISNULL(D.[DebtorName], '''') AS [DebtorName], ''%CompanyName%'' AS [CompanyName] FROM [TMS_Consignment] C LEFT JOIN [Debtor] D ON D.[ID] = C.[DebtorID] WHERE C.[ID] = %ConsignmentID%) AS [TMS_Consignment]',
    'Consignment mail merge')
GO
-- The remaining mail-merge statements. Most types' runs append " WHERE [ID] = <document>", so these select from a
-- derived table: a creditor payment's remittance advice, a creditor invoice and a subcontractor payment (each with its
-- creditor), a pre-delivery confirmation and a consignment's pre-delivery booking (with the sender or receiver), a sales
-- quote (also its pro-forma invoice) with its customer or prospect, a sales order's pro-forma invoice, a stock order, a
-- cancelled customer order, a consignment for its pickup notice and in-transit alerts, and a manifest whose consignments
-- were not scanned. A pallet load's run appends " WHERE [WMS_PalletLoad].[ID] = <load>" and fills the company fields; a
-- consignment's proof of delivery fills %ConsignmentID%; the consignment invoice summary takes the invoice's path.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('MAILMERGE_REMITTANCE',
    'SELECT * FROM (SELECT P.[ID], P.[PaymentNo], P.[PaymentDate], P.[PaymentReference], P.[TotalAmount], ISNULL(C.[Code], '''') AS [CreditorCode], ISNULL(C.[Name], '''') AS [CreditorName] FROM [FMS_CreditorPaymentsHeader] P LEFT JOIN [Creditor] C ON C.[ID] = P.[CreditorID]) AS [FMS_CreditorPaymentsHeader]',
    'Remittance advice mail merge'),
    ('MAILMERGE_CREDITOR_INVOICE',
    'SELECT * FROM (SELECT I.[ID], I.[InvoiceNo], I.[InvoiceRef], I.[Reference], I.[InvoiceDate], I.[DueDate], I.[GrossAmount], I.[TaxAmount], I.[NettAmount], ISNULL(C.[Code], '''') AS [CreditorCode], ISNULL(C.[Name], '''') AS [CreditorName] FROM [FMS_CreditorInvoice] I LEFT JOIN [Creditor] C ON C.[ID] = I.[CreditorID]) AS [FMS_CreditorInvoice]',
    'Creditor invoice mail merge'),
    ('MAILMERGE_SUBCONTRACTOR_PAYMENT',
    'SELECT * FROM (SELECT S.[ID], S.[PaymentNo], S.[PaymentDate], S.[TotalDeliveryHours], S.[TotalPickupHours], S.[NetAmount], S.[TotalTax], S.[TotalAmount], ISNULL(C.[Code], '''') AS [SubcontractorCode], ISNULL(C.[Name], '''') AS [SubcontractorName] FROM [SubcontractorPaymentHeader] S LEFT JOIN [TMS_Subcontractor] T ON T.[ID] = S.[SubcontractorID] LEFT JOIN [Creditor] C ON C.[ID] = T.[CreditorID]) AS [SubcontractorPaymentHeader]',
    'Subcontractor payment mail merge'),
    ('MAILMERGE_PRE_DELIVERY_CONFIRMATION',
    'SELECT * FROM (SELECT PD.[ID], PD.[ConsignmentDeliveryDate], PD.[ManifestStartDate], PD.[ManifestFinishDate], PD.[BookedWith], ISNULL(M.[ManifestNumber], '''') AS [ManifestNumber], ISNULL(SR.[Code], '''') AS [ReceiverCode], ISNULL(SR.[Name], '''') AS [ReceiverName] FROM [TMS_PreDeliveryConfirmation] PD LEFT JOIN [TMS_Manifest] M ON M.[ID] = PD.[ManifestID] LEFT JOIN [SenderReceiver] SR ON SR.[ID] = PD.[SenderReceiverID]) AS [TMS_PreDeliveryConfirmation]',
    'Pre-delivery confirmation mail merge'),
    ('MAILMERGE_CONSIGNMENT_PRE_DELIVERY',
    'SELECT * FROM (SELECT PD.[ID], PD.[BookinDate], PD.[BookedWith], ISNULL(SR.[Code], '''') AS [ReceiverCode], ISNULL(SR.[Name], '''') AS [ReceiverName] FROM [TMS_CNPreDelivery] PD LEFT JOIN [SenderReceiver] SR ON SR.[ID] = PD.[SenderReceiverID]) AS [TMS_CNPreDelivery]',
    'Consignment pre-delivery mail merge'),
    ('MAILMERGE_SALES_QUOTE',
    'SELECT * FROM (SELECT Q.[ID], Q.[OrderNo], Q.[OrderDate], Q.[CustomerReference], Q.[Reference], Q.[DestinationName], COALESCE(D.[DebtorName], P.[ProspectName], '''') AS [CustomerName] FROM [SalesOrder_Quote] Q LEFT JOIN [Debtor] D ON D.[ID] = Q.[CustomerID] LEFT JOIN [Prospect] P ON P.[ID] = Q.[ProspectID]) AS [SalesOrder_Quote]',
    'Sales quote mail merge'),
    ('MAILMERGE_SALES_ORDER',
    'SELECT * FROM (SELECT SO.[ID], SO.[OrderNo], SO.[BackOrderNo], SO.[OrderDate], SO.[CustomerReference], SO.[Reference], SO.[DestinationName], ISNULL(D.[DebtorNo], '''') AS [DebtorCode], ISNULL(D.[DebtorName], '''') AS [DebtorName] FROM [SalesOrder] SO LEFT JOIN [Debtor] D ON D.[ID] = SO.[CustomerID]) AS [SalesOrder]',
    'Sales order mail merge'),
    ('MAILMERGE_STOCK_ORDER',
    'SELECT * FROM (SELECT SO.[ID], SO.[OrderNo], SO.[BackOrderNo], SO.[OrderDate], SO.[DateWanted], SO.[ETADate], SO.[Reference], SO.[DeliveryDocketNo], SO.[PrincipalName], SO.[SupplierName], SO.[ReceiverName] FROM [StockOrder] SO) AS [StockOrder]',
    'Stock order mail merge'),
    ('MAILMERGE_CUSTOMER_ORDER',
    'SELECT * FROM (SELECT CO.[ID], CO.[OrderNo], CO.[BackOrderNo], CO.[OrderDate], CO.[CustomerReference], CO.[Reference], CO.[DestinationName], ISNULL(D.[DebtorNo], '''') AS [DebtorCode], ISNULL(D.[DebtorName], '''') AS [DebtorName] FROM [CustomerOrder] CO LEFT JOIN [Debtor] D ON D.[ID] = CO.[CustomerID]) AS [CustomerOrder]',
    'Customer order mail merge'),
    ('MAILMERGE_CONSIGNMENT_ALERT',
    'SELECT * FROM (SELECT C.[ID], C.[Consignment_Number], C.[Consignment_Reference], C.[CustomerReference], C.[SenderName], C.[SenderContactName], C.[PickupDate], C.[PickupTimeFrom], C.[PickupTimeTo], C.[ReceiverName], C.[ReceiverContactName], C.[DeliveryDate], ISNULL(D.[DebtorName], '''') AS [DebtorName] FROM [TMS_Consignment] C LEFT JOIN [Debtor] D ON D.[ID] = C.[DebtorID]) AS [TMS_Consignment]',
    'Consignment pickup and in-transit mail merge'),
    ('MAILMERGE_MANIFEST_NON_SCANNED',
    'SELECT * FROM (SELECT M.[ID], M.[ManifestNumber], M.[DateEntered], M.[EstStartDateTime], M.[EstFinishDateTime], M.[LoadedBy] FROM [TMS_Manifest] M) AS [TMS_Manifest]',
    'Manifest non-scanned consignments mail merge'),
    ('MAILMERGE_CONSIGNMENT_POD',
    'SELECT * FROM (SELECT C.[ID], C.[Consignment_Number], C.[CustomerReference], C.[ReceiverName], C.[ActualDeliveryDate], ISNULL(POD.[ReceivedBy], '''') AS [ReceivedBy], POD.[DateSigned], ISNULL(POD.[ConditionNote], '''') AS [ConditionNote], ''%CompanyName%'' AS [CompanyName] FROM [TMS_Consignment] C LEFT JOIN [TMS_POD] POD ON POD.[ID] = C.[PODID] WHERE C.[ID] = %ConsignmentID%) AS [TMS_Consignment]',
    'Consignment proof of delivery mail merge'),
    ('MAILMERGE_PALLET_LOAD',
    'SELECT [WMS_PalletLoad].[ID], [WMS_PalletLoad].[LoadNo], [WMS_PalletLoad].[EnteredDate], [WMS_PalletLoad].[NumPallets], ISNULL([Debtor].[DebtorNo], '''') AS [DebtorCode], ISNULL([Debtor].[DebtorName], '''') AS [DebtorName], ''%CompanyName%'' AS [CompanyName] FROM [WMS_PalletLoad] LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_PalletLoad].[CustomerID]',
    'Pallet load mail merge'),
    ('MAILMERGE_CONSIGNMENT_INVOICE_SUMMARY',
    'SELECT [fms_invoiceheader].[ID], [fms_invoiceheader].[InvoiceNo], [fms_invoiceheader].[DateField1] AS [InvoiceDate], [fms_invoiceheader].[TotalAmount], (SELECT COUNT(*) FROM [TMS_Consignment] WHERE [TMS_Consignment].[InvoiceID] = [fms_invoiceheader].[ID]) AS [ConsignmentCount], ISNULL([Debtor].[DebtorNo], '''') AS [DebtorCode], ISNULL([Debtor].[DebtorName], '''') AS [DebtorName], ''%CompanyName%'' AS [CompanyName] FROM [fms_invoiceheader] LEFT JOIN [Debtor] ON [Debtor].[ID] = %DebtorID%',
    'Consignment invoice summary mail merge')
GO
-- The consignment audit log's mail merge: the run appends " WHERE [ID] = <manifest queue entry>", with the entry's manifest.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('MAILMERGE_CONSIGNMENT_AUDIT_LOG',
    'SELECT * FROM (SELECT Q.[ID], Q.[ManifestID], Q.[WhenQueued], ISNULL(M.[ManifestNumber], '''') AS [ManifestNumber] FROM [PDA_ManifestQueue] Q LEFT JOIN [TMS_Manifest] M ON M.[ID] = Q.[ManifestID]) AS [PDA_ManifestQueue]',
    'Consignment audit log mail merge')
GO
-- A purchase credit's mail merge (the generic builder's, for its supplier): the run appends " WHERE [ID] = <credit>".
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('MAILMERGE_PURCHASE_CREDIT',
    'SELECT * FROM (SELECT PC.[ID], PC.[CreditNo], PC.[CreditDate], PC.[Reference], PC.[TotalAmount], ISNULL(C.[Code], '''') AS [SupplierCode], ISNULL(C.[Name], '''') AS [SupplierName] FROM [PurchaseCredit] PC LEFT JOIN [Creditor] C ON C.[ID] = PC.[SupplierID]) AS [PurchaseCredit]',
    'Purchase credit mail merge')
GO
-- Stored statement OutstandingCustomerOrderImportExceptions (clsEmail_CustomerOrderImportExceptions.GetMailAttachment): the
-- customer order import exceptions not yet cleared, exported as the scheduled mail's attachment, with their order and type.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('OutstandingCustomerOrderImportExceptions',
    'SELECT ISNULL(CO.[OrderNo], '''') AS [OrderNo], ISNULL(CO.[CustomerReference], '''') AS [CustomerReference], ISNULL(T.[Description], '''') AS [ExceptionType],
        E.[ErrorMessage], E.[FileName], E.[LogWhen]
    FROM [CustomerOrderImportExceptions] E
    LEFT JOIN [CustomerOrder] CO ON CO.[ID] = E.[CustomerOrderID]
    LEFT JOIN [Param] T ON T.[ID] = E.[CustomerOrderImportExceptionTypeID]
    WHERE E.[IsExceptionCleared] = 0
    ORDER BY E.[LogWhen], E.[ID]',
    'E.[ID]', 0, 0, 0, 0, 0, 'Customer order import exceptions not yet cleared', 'Outstanding order import exceptions')
GO
-- ==== Transport's fleet, diaries, report designer, registers and tyres: tables, functions and stored statements ====
-- A debtor's or sender/receiver's delivery charge accounts (ReferenceTypeEnum 1 debtor, 2 sender/receiver)
CREATE TABLE [DeliveryChargeAccount] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [ReferenceTypeEnum] INT NOT NULL DEFAULT 0,
    [ReferenceID] INT NOT NULL DEFAULT 0,
    [ChargeAccountID] INT NOT NULL DEFAULT 0,
    [CalculateAccountID] INT NOT NULL DEFAULT 0,
    [Default] INT NOT NULL DEFAULT 0,
    [Active] INT NOT NULL DEFAULT 1,
    [DateCreated] DATETIME NULL,
    [CreatedByID] INT NOT NULL DEFAULT 0,
    [LastUpdated] DATETIME NULL,
    [UpdatedByID] INT NOT NULL DEFAULT 0
)
GO

-- ==== Printing and print layouts: tables, functions and stored statements ====
-- services2: stored statement prnManifestPrintQuery (clsPrintManifest, %ManifestID%): a row a consignment line on the
-- manifest (a line of each consignment put on whole, an item's line and its own measures for a consignment put on by item,
-- which clsPrintManifest.ProcessCNItemLines adds up a line), with every column the manifest pages read from its rows: the
-- manifest's header and footer fields, its depots, subcontractor, carrier, fleet and driver, and each line's consignment,
-- sender/receiver, freight, measures, amount and DG flag ('DG' on a dangerous-goods line, else '').
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('prnManifestPrintQuery',
    'SELECT M.[ID] AS [ManifestID], M.[ManifestNumber], M.[DateEntered], M.[EstStartDateTime], M.[EstFinishDateTime], M.[EstFinishDateTime] AS [ETA],
        M.[SealNumber], M.[LoadedBy], M.[Note], M.[SubcontractorInvoiceRef], M.[SubcontractorCost], RH.[Code] AS [RouteCode],
        FD.[Code] AS [FromDepotCode], FD.[Name] AS [FromDepotName], FA.[Address] AS [FromDepotAddress], FA.[Postcode] AS [FromDepotPostCode], FC.[Description] AS [FromDepotCountry],
        TD.[Code] AS [ToDepotCode], TD.[Name] AS [ToDepotName], TA.[Address] AS [ToDepotAddress], TA.[Postcode] AS [ToDepotPostCode], TC.[Description] AS [ToDepotCountry],
        SCR.[Name] AS [SubcontractorName], CCR.[Name] AS [CarrierName], F.[FleetNo] AS [Fleet], F.[FleetNo], F.[RegistrationNo] AS [Rego], DRV.[Name] AS [DriverName],
        C.[ID] AS [ConsignmentID], CL.[ID] AS [ConsignmentLineID], ML.[CNItemLineID], I.[ItemNo],
        C.[Consignment_Number], C.[Consignment_Reference], C.[Instructions] AS [Consignment_Instructions], CTR.[ContainerNo],
        SND.[Code] AS [SenderCode], C.[SenderName], RCV.[Code] AS [ReceiverCode], C.[ReceiverName], RA.[Suburb],
        FT.[Code] AS [FreightType], CL.[Description] AS [FreightDesc], D.[DebtorNo],
        ISNULL(I.[Items], CL.[Items]) AS [Items], ISNULL(I.[Pallets], CL.[Pallets]) AS [Pallets], ISNULL(I.[PalletSpaces], CL.[PalletSpaces]) AS [PalletSpaces],
        ISNULL(I.[Weight], CL.[Weight]) AS [Weight], ISNULL(I.[Cubic], CL.[Cubic]) AS [Cubic], CL.[LineTotal] AS [TotalAmount],
        CASE WHEN CL.[DGFreightFlag] = 1 THEN ''DG'' ELSE '''' END AS [DGFlag]
    FROM [TMS_Manifest] M
    INNER JOIN [TMS_ManifestLine] ML ON ML.[ManifestID] = M.[ID]
    INNER JOIN [TMS_Consignment] C ON C.[ID] = ML.[ConsignmentID]
    LEFT JOIN [TMS_CNItemLine] I ON I.[ID] = ML.[CNItemLineID]
    INNER JOIN [TMS_ConsignmentLine] CL ON CL.[ConsignmentID] = C.[ID] AND (ML.[CNItemLineID] = 0 OR CL.[ID] = I.[ConsignmentLineID])
    LEFT JOIN [RouteHeader] RH ON RH.[ID] = M.[RouteCodeID]
    LEFT JOIN [TMS_Depot] FD ON FD.[ID] = M.[FromDepotID]
    LEFT JOIN [Address] FA ON FA.[ID] = FD.[AddressID]
    LEFT JOIN [Param] FC ON FC.[ID] = FA.[CountryID]
    LEFT JOIN [TMS_Depot] TD ON TD.[ID] = M.[ToDepotID]
    LEFT JOIN [Address] TA ON TA.[ID] = TD.[AddressID]
    LEFT JOIN [Param] TC ON TC.[ID] = TA.[CountryID]
    LEFT JOIN [TMS_Subcontractor] SC ON SC.[ID] = M.[SubcontractorID]
    LEFT JOIN [Creditor] SCR ON SCR.[ID] = SC.[CreditorID]
    LEFT JOIN [TMS_Subcontractor] CA ON CA.[ID] = M.[CarrierID]
    LEFT JOIN [Creditor] CCR ON CCR.[ID] = CA.[CreditorID]
    LEFT JOIN [Fleet] F ON F.[ID] = M.[FleetID]
    LEFT JOIN [TMS_Driver] DRV ON DRV.[ID] = M.[DriverID]
    LEFT JOIN [TMS_Container] CTR ON CTR.[ID] = C.[ContainerID]
    LEFT JOIN [SenderReceiver] SND ON SND.[ID] = C.[SenderID]
    LEFT JOIN [SenderReceiver] RCV ON RCV.[ID] = C.[ReceiverID]
    LEFT JOIN [Address] RA ON RA.[ID] = C.[ReceiverAddressID]
    LEFT JOIN [Param] FT ON FT.[ID] = C.[FreightTypeID]
    LEFT JOIN [Debtor] D ON D.[ID] = C.[DebtorID]
    WHERE M.[ID] = %ManifestID%
    ORDER BY ML.[OrderPosition], ML.[ID], CL.[ID]',
    '', 0, GETDATE(), 0, 0, 0, 0, 'A manifest''s consignment lines for its printout: %ManifestID% the manifest.', 'Manifest printout')
GO
-- services2: stored statement prnManifestDGPrintQuery (clsPrintManifest.InitDGDocument, %ManifestID%): the manifest's
-- dangerous-goods lines (DGFreightFlag set, the lines prnManifestPrintQuery flags 'DG'), a row a consignment line (an item's
-- measures for a consignment put on by item), with every column the DG declaration pages read: the manifest's header fields,
-- depots and subcontractor, and each line's UN number, shipping name, class, subclass, packing group, package type, counts,
-- DG weight ('K' kilograms, 'L' litres), reference and consignment number. The printout sorts the rows by UN number.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('prnManifestDGPrintQuery',
    'SELECT M.[ID] AS [ManifestID], M.[ManifestNumber], M.[DateEntered], M.[SealNumber], M.[LoadedBy], SCR.[Name] AS [SubcontractorName],
        FD.[Name] AS [FromDepotName], FA.[Address] AS [FromDepotAddress], FA.[Postcode] AS [FromDepotPostCode], FC.[Description] AS [FromDepotCountry],
        TD.[Name] AS [ToDepotName], TA.[Address] AS [ToDepotAddress], TA.[Postcode] AS [ToDepotPostCode], TC.[Description] AS [ToDepotCountry],
        C.[ID] AS [ConsignmentID], CL.[ID] AS [ConsignmentLineID], C.[Consignment_Number], CL.[Reference], CL.[Description],
        CL.[DGUNIDNumber], CL.[DGShippingDesc], CL.[DGClassID], CL.[DGSubClassID], CL.[DGPackGroupID],
        ISNULL(I.[Items], CL.[Items]) AS [Items], ISNULL(I.[Pallets], CL.[Pallets]) AS [Pallets], ISNULL(I.[DGWeightValue], CL.[DGWeightValue]) AS [DGWeightValue], CL.[DGWeightType]
    FROM [TMS_Manifest] M
    INNER JOIN [TMS_ManifestLine] ML ON ML.[ManifestID] = M.[ID]
    INNER JOIN [TMS_Consignment] C ON C.[ID] = ML.[ConsignmentID]
    LEFT JOIN [TMS_CNItemLine] I ON I.[ID] = ML.[CNItemLineID]
    INNER JOIN [TMS_ConsignmentLine] CL ON CL.[ConsignmentID] = C.[ID] AND (ML.[CNItemLineID] = 0 OR CL.[ID] = I.[ConsignmentLineID])
    LEFT JOIN [TMS_Depot] FD ON FD.[ID] = M.[FromDepotID]
    LEFT JOIN [Address] FA ON FA.[ID] = FD.[AddressID]
    LEFT JOIN [Param] FC ON FC.[ID] = FA.[CountryID]
    LEFT JOIN [TMS_Depot] TD ON TD.[ID] = M.[ToDepotID]
    LEFT JOIN [Address] TA ON TA.[ID] = TD.[AddressID]
    LEFT JOIN [Param] TC ON TC.[ID] = TA.[CountryID]
    LEFT JOIN [TMS_Subcontractor] SC ON SC.[ID] = M.[SubcontractorID]
    LEFT JOIN [Creditor] SCR ON SCR.[ID] = SC.[CreditorID]
    WHERE M.[ID] = %ManifestID% AND CL.[DGFreightFlag] = 1
    ORDER BY CL.[DGUNIDNumber], CL.[ID]',
    '', 0, GETDATE(), 0, 0, 0, 0, 'A manifest''s dangerous-goods lines for its DG declaration: %ManifestID% the manifest.', 'Manifest DG declaration')
GO

-- ---- Print layouts: transport, services and shared printouts ----
-- Each Param print format is a list of sections (Code), each a fragment of the page markup lib/Print_Preview
-- reads (TextField4: the first opens the REPORT, the last closes it, each holds one section element with its
-- LABEL/DATA/LINE items placed in mm from the page's top left), NumField1 the height the section takes,
-- NumField2 the page height where the code reads it; the code replaces the %...% names with the document's values.
-- The purchase order (clsPrintPurchaseOrder): its number, date, supplier and receiver, a row a product,
-- its charges and notes, and the totals.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES
('PURCHASE_ORDER_PRINT_FORMAT', 'DOCUMENT_HEADER', 'Order header', '<REPORT><HEADER><LABEL X="10" Y="10">Purchase order</LABEL><LABEL X="150" Y="10">%OrderNo%</LABEL><LABEL X="150" Y="16">%OrderDate%</LABEL><LABEL X="10" Y="22">%CustDetails%</LABEL><LABEL X="110" Y="22">%DestinationDetails%</LABEL></HEADER>', 50, 297, NULL, GETDATE()),
('PURCHASE_ORDER_PRINT_FORMAT', 'LINE_DETAILS', 'Order line', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode%</LABEL><LABEL X="45" Y="%LineY1%" WIDTH="90">%ProductDescription%</LABEL><LABEL X="140" Y="%LineY1%">%Quantity%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, NULL, 90, GETDATE()),
('PURCHASE_ORDER_PRINT_FORMAT', 'EXTRA_CHG_DETAILS', 'Order charge', '<BODY><LABEL X="45" Y="%LineY1%">%ChargeDescription%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, NULL, NULL, GETDATE()),
('PURCHASE_ORDER_PRINT_FORMAT', 'NOTES', 'Order notes', '<BODY><LABEL X="10" Y="%LineY1%">%Notes%</LABEL></BODY>', 5, NULL, NULL, GETDATE()),
('PURCHASE_ORDER_PRINT_FORMAT', 'DOCUMENT_FOOTER', 'Order footer', '<FOOTER><LABEL X="120" Y="265">Tax %TaxAmount%</LABEL><LABEL X="120" Y="272">Total %TotalOrder%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 35, NULL, NULL, GETDATE())
GO
-- The purchase request (clsPrintPurchaseRequest): its number, date, reference and ship-to, a row a product, its notes.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('PURCHASE_REQUEST_PRINT_FORMAT', 'DOCUMENT_HEADER', 'Request header', '<REPORT><HEADER><LABEL X="10" Y="10">Purchase request</LABEL><LABEL X="150" Y="10">%RequestNo%</LABEL><LABEL X="150" Y="16">%RequestDate%</LABEL><LABEL X="10" Y="16">%Reference%</LABEL><LABEL X="10" Y="22">%ShipToDetails%</LABEL></HEADER>', 50, 297, GETDATE()),
('PURCHASE_REQUEST_PRINT_FORMAT', 'LINE_DETAILS', 'Request line', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode%</LABEL><LABEL X="45" Y="%LineY1%" WIDTH="90">%ProductDescription%</LABEL><LABEL X="140" Y="%LineY1%">%Quantity%</LABEL><LABEL X="160" Y="%LineY1%">%RequiredDate%</LABEL></BODY>', 6, NULL, GETDATE()),
('PURCHASE_REQUEST_PRINT_FORMAT', 'NOTES', 'Request notes', '<BODY><LABEL X="10" Y="%LineY1%">%Notes%</LABEL></BODY>', 5, NULL, GETDATE()),
('PURCHASE_REQUEST_PRINT_FORMAT', 'DOCUMENT_FOOTER', 'Request footer', '<FOOTER><LABEL X="10" Y="272">%EnteredByName%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 35, NULL, GETDATE())
GO
-- The sales quote (clsSalesQuotePrint): its number, date, customer and delivery, a row a product, its charges, the totals.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('SALES_QUOTE_PRINT_FORMAT', 'DocumentHeader', 'Quote header', '<REPORT><HEADER><LABEL X="10" Y="10">Quotation</LABEL><LABEL X="150" Y="10">%QuoteNo%</LABEL><LABEL X="150" Y="16">%OrderDate%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL><LABEL X="110" Y="22">%DelDetails%</LABEL></HEADER>', 50, 297, GETDATE()),
('SALES_QUOTE_PRINT_FORMAT', 'LineDetail', 'Quote line', '<BODY><LABEL X="10" Y="%LineY1%">%Product%</LABEL><LABEL X="45" Y="%LineY1%" WIDTH="85">%Description%</LABEL><LABEL X="135" Y="%LineY1%">%QtyOrd%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, NULL, GETDATE()),
('SALES_QUOTE_PRINT_FORMAT', 'ExtraChargesDetail', 'Quote charge', '<BODY><LABEL X="45" Y="%LineY1%">%ChargeDesc%</LABEL><LABEL X="170" Y="%LineY1%">%ChargeTotal%</LABEL></BODY>', 6, NULL, GETDATE()),
('SALES_QUOTE_PRINT_FORMAT', 'DocumentFooter', 'Quote footer', '<FOOTER><LABEL X="120" Y="265">Tax %TotalTax%</LABEL><LABEL X="120" Y="272">Total %TotalAmount%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 35, NULL, GETDATE())
GO
-- The pallet load (clsPalletLoadPrint): its number, customer and pallet count, a row a pallet.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('PALLET_LOAD_PRINT_FORMAT', 'DocumentHeader', 'Load header', '<REPORT><HEADER><LABEL X="10" Y="10">Pallet load</LABEL><LABEL X="150" Y="10">%LoadNo%</LABEL><LABEL X="150" Y="16">%WhenEntered%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL><LABEL X="150" Y="22">%NumPallets%</LABEL></HEADER>', 50, 297, GETDATE()),
('PALLET_LOAD_PRINT_FORMAT', 'PalletLine', 'Load pallet', '<BODY><LABEL Y="%LineYPlus%" X="10">%PalletNo%</LABEL><LABEL Y="%LineYPlus%" X="45">%ProductCode%</LABEL><LABEL Y="%LineYPlus%" X="80" WIDTH="70">%ProductDesc%</LABEL><LABEL Y="%LineYPlus%" X="160">%Quantity%</LABEL></BODY>', 6, NULL, GETDATE()),
('PALLET_LOAD_PRINT_FORMAT', 'DocumentFooter', 'Load footer', '<FOOTER><LABEL X="10" Y="285">%PageNo%</LABEL></FOOTER></REPORT>', 20, NULL, GETDATE())
GO
-- The transport invoice (clsTMSInvoicePrint, and clsTMSInvoicePrint_Detail.PrintInvoice): its number, date and
-- customer, under each consignment a row a line and charge with the consignment's total, the summary and
-- remittance slip, and the invoice total; a credit note (first line's NumField7 2) its credited consignments and summary.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('INVOICE_PRINTING_FORMAT', 'DocumentHeader', 'Invoice header', '<REPORT><HEADER><LABEL X="10" Y="10">Tax invoice</LABEL><LABEL X="150" Y="10">%InvoiceNo%</LABEL><LABEL X="150" Y="16">%InvoiceDate% %AccountNo%</LABEL><LABEL X="150" Y="22">%CreditInvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL></HEADER>', 50, 297, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'CreditDocumentHeader', 'Credit note header', '<REPORT><HEADER><LABEL X="10" Y="10">Credit note</LABEL><LABEL X="150" Y="10">%InvoiceNo%</LABEL><LABEL X="150" Y="16">%InvoiceDate% %AccountNo%</LABEL><LABEL X="150" Y="22">%CreditInvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL></HEADER>', 50, 297, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'DebtorHeader', 'Debtor of the lines below', '<BODY><LABEL Y="%LineYPlus%" X="10">%DebtorCode% %DebtorDesc%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'ConsignmentHeader', 'Consignment', '<BODY><LABEL X="10" Y="%LineY2%">%ConNumber%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'LineDetail', 'Consignment line', '<BODY><LABEL X="50" Y="%LineY3%">%ItemDesc%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'ExtraConsLine', 'Further consignment line', '<BODY><LABEL X="50" Y="%LineY3%">%ItemDesc%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'ExtraChargeLineDetail', 'Consignment charge', '<BODY><LABEL X="50" Y="%LineY3%">%ChargeDetails%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'ConsignmentFooter', 'Consignment total', '<BODY><LABEL X="130" Y="%LineY3%">Total</LABEL><LABEL X="170" Y="%LineY3%">%TotalAmount%</LABEL></BODY>', 8, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'CreditNoteHeader', 'Credited consignment', '<BODY><LABEL X="10" Y="%LineY2%">%ConNumber%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'CreditLineDetail', 'Credit line', '<BODY><LABEL X="50" Y="%LineY3%">%ChargeDetails%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'CreditNoteFooter', 'Credit total', '<BODY><LABEL X="130" Y="%LineY3%">Total</LABEL><LABEL X="170" Y="%LineY3%">%TotalAmount%</LABEL></BODY>', 8, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'SummaryDetails', 'Invoice summary', '<BODY><LABEL X="120" Y="%LineY2%">GST %TotalGST%</LABEL><LABEL X="120" Y="%LineY5%">Total %WeekTrading%</LABEL></BODY>', 15, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'CreditSummaryDetails', 'Credit note summary', '<BODY><LABEL X="120" Y="%LineY2%">GST %TotalGST%</LABEL><LABEL X="120" Y="%LineY5%">Credit %WeekTrading%</LABEL></BODY>', 15, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'RemittanceDetails', 'Remittance', '<BODY><LABEL X="10" Y="%LineY12%">Remittance %InvoiceNo% %AccountNo%</LABEL><LABEL X="120" Y="%LineY13%">Due %TotalDue%</LABEL></BODY>', 20, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="150" Y="272">continued</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 30, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT', 'DocumentFooter', 'Invoice footer', '<FOOTER><LABEL X="120" Y="272">Total %TotalAmt%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 30, NULL, GETDATE())
GO
-- The detailed transport invoice (clsTMSInvoicePrint_Detail.PrintInvoice_Detail): the same with the price worked
-- out under each line and the consignment's notes in the summary.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('INVOICE_PRINTING_FORMAT_DETAIL', 'DocumentHeader', 'Invoice header', '<REPORT><HEADER><LABEL X="10" Y="10">Invoice detail</LABEL><LABEL X="150" Y="10">%InvoiceNo%</LABEL><LABEL X="150" Y="16">%InvoiceDate% %AccountNo%</LABEL><LABEL X="150" Y="22">%CreditInvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL></HEADER>', 50, 297, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'CreditDocumentHeader', 'Credit note header', '<REPORT><HEADER><LABEL X="10" Y="10">Credit note</LABEL><LABEL X="150" Y="10">%InvoiceNo%</LABEL><LABEL X="150" Y="16">%InvoiceDate% %AccountNo%</LABEL><LABEL X="150" Y="22">%CreditInvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL></HEADER>', 50, 297, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'DebtorHeader', 'Debtor of the lines below', '<BODY><LABEL Y="%LineYPlus%" X="10">%DebtorCode% %DebtorDesc%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'ConsignmentHeader', 'Consignment', '<BODY><LABEL X="10" Y="%LineY2%">%ConNumber%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'LineDetail', 'Consignment line', '<BODY><LABEL X="50" Y="%LineY3%">%ItemDesc%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'ExtraConsLine', 'Further consignment line', '<BODY><LABEL X="50" Y="%LineY3%">%ItemDesc%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'ExtraChargeLineDetail', 'Consignment charge', '<BODY><LABEL X="50" Y="%LineY3%">%ChargeDetails%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'ConsignmentFooter', 'Consignment total', '<BODY><LABEL X="130" Y="%LineY3%">Total</LABEL><LABEL X="170" Y="%LineY3%">%TotalAmount%</LABEL></BODY>', 8, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'PriceCalculation', 'Price worked out', '<BODY><LABEL X="50" Y="%PriceCalculation_LineY%">%DETAIL%</LABEL></BODY>', 5, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'CreditNoteHeader', 'Credited consignment', '<BODY><LABEL X="10" Y="%LineY2%">%ConNumber%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'CreditLineDetail', 'Credit line', '<BODY><LABEL X="50" Y="%LineY3%">%ChargeDetails%</LABEL><LABEL X="170" Y="%LineY3%">%ChargeAmount%</LABEL></BODY>', 6, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'CreditNoteFooter', 'Credit total', '<BODY><LABEL X="130" Y="%LineY3%">Total</LABEL><LABEL X="170" Y="%LineY3%">%TotalAmount%</LABEL></BODY>', 8, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'SummaryDetails', 'Invoice summary', '<BODY><LABEL X="10" Y="%LineY2%" WIDTH="100">%CRMNotes%</LABEL><LABEL X="120" Y="%LineY2%">GST %TotalGST%</LABEL><LABEL X="120" Y="%LineY5%">Total %WeekTrading%</LABEL></BODY>', 15, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'RemittanceDetails', 'Remittance', '<BODY><LABEL X="10" Y="%LineY12%">Remittance %InvoiceNo% %AccountNo%</LABEL><LABEL X="120" Y="%LineY13%">Due %TotalDue%</LABEL></BODY>', 20, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="150" Y="272">continued</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 30, NULL, GETDATE()),
('INVOICE_PRINTING_FORMAT_DETAIL', 'DocumentFooter', 'Invoice footer', '<FOOTER><LABEL X="120" Y="272">Total %TotalAmt%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 30, NULL, GETDATE())
GO
-- The package sheet (clsPackageSheetPrint): the pallet's number and barcode, a row a product on it.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('PACKAGE_SHEET_PRINTING_FORMAT', 'DocumentHeader', 'Sheet header', '<REPORT><HEADER><LABEL X="10" Y="10">Package sheet</LABEL><LABEL X="150" Y="10">%PalletNo%</LABEL><PICTURE X="10" Y="18" WIDTH="90" HEIGHT="20">%BarcodeName%</PICTURE><LABEL X="150" Y="16">%IncludeSlipsheet%</LABEL></HEADER>', 50, 297, GETDATE()),
('PACKAGE_SHEET_PRINTING_FORMAT', 'PackageLine', 'Sheet line', '<BODY><LABEL Y="%LineYStart%" X="10">%ProductCode%</LABEL><LABEL Y="%LineYStart%" X="45" WIDTH="70">%ProductDesc%</LABEL><LABEL Y="%LineYStart%" X="120">%SerialBatch%</LABEL><LABEL Y="%LineYStart%" X="170">%Quantity%</LABEL></BODY>', 6, NULL, GETDATE()),
('PACKAGE_SHEET_PRINTING_FORMAT', 'DocumentFooter', 'Sheet footer', '<FOOTER><LABEL X="10" Y="285">%PageNo%/%NumPages% %PrintWhen%</LABEL></FOOTER></REPORT>', 20, NULL, GETDATE())
GO
-- The purchase credit request (clsPrintPurchaseCreditRequest): the credit's number, date, supplier and reason, a row a product, its charges, the totals.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('PURCHASE_CREDIT_REQUEST_PRINT_FORMAT', 'DOCUMENT_HEADER', 'Credit header', '<REPORT><HEADER><LABEL X="10" Y="10">Credit request %RePrint%</LABEL><LABEL X="150" Y="10">%CreditNo%</LABEL><LABEL X="150" Y="16">%CreditDate%</LABEL><LABEL X="10" Y="22">%ChargedDetails%</LABEL><LABEL X="110" Y="22">%Reason% %Reference%</LABEL></HEADER>', 50, 297, GETDATE()),
('PURCHASE_CREDIT_REQUEST_PRINT_FORMAT', 'LINE_DETAILS', 'Credit line', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode%</LABEL><LABEL X="45" Y="%LineY1%" WIDTH="90">%ProductDescription%</LABEL><LABEL X="140" Y="%LineY1%">%QtyCredited%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, NULL, GETDATE()),
('PURCHASE_CREDIT_REQUEST_PRINT_FORMAT', 'EXTRA_CHG_DETAILS', 'Credit charge', '<BODY><LABEL X="45" Y="%LineY1%">%ChargeDescription%</LABEL><LABEL X="170" Y="%LineY1%">%ChargeTotal%</LABEL></BODY>', 6, NULL, GETDATE()),
('PURCHASE_CREDIT_REQUEST_PRINT_FORMAT', 'DOCUMENT_FOOTER', 'Credit footer', '<FOOTER><LABEL X="120" Y="265">Tax %TaxAmount%</LABEL><LABEL X="120" Y="272">Total %TotalAmount%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 35, NULL, GETDATE())
GO
-- The purchase credit's picking slip and despatch docket (clsPrintPurchaseCreditPickSlip, both from the generic sections): the credit's
-- number and dates, a row a product with the quantity sent, the totals.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT', 'DOCUMENT_HEADER', 'Slip header', '<REPORT><HEADER><LABEL X="10" Y="10">%DocumentTitle% %Reprint%</LABEL><LABEL X="150" Y="10">%CreditNo%</LABEL><LABEL X="150" Y="16">%DelDate%</LABEL><LABEL X="10" Y="22">%ChargedDetails%</LABEL><LABEL X="110" Y="22">%DestinationDetails%</LABEL></HEADER>', 50, 297, GETDATE()),
('PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT', 'LINE_DETAILS', 'Slip line', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode%</LABEL><LABEL X="45" Y="%LineY1%" WIDTH="90">%ProductDescription%</LABEL><LABEL X="140" Y="%LineY1%">%QtyDespatched%</LABEL><LABEL X="170" Y="%LineY1%">%BinCode%</LABEL></BODY>', 6, NULL, GETDATE()),
('PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT', 'DOCUMENT_FOOTER', 'Slip footer', '<FOOTER><LABEL X="120" Y="272">Total %TotalAmount%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 30, NULL, GETDATE())
GO
-- The withholding tax certificate (clsPrintWTForm, a page a copy name): its number, the withholder and the payee, a row a tax at
-- the place its WTAX_TYPE gives, the total tax in figures and words.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('WTAX_PRINTFORMAT', 'DOCUMENT_HEADER', 'Certificate header', '<REPORT><HEADER><LABEL X="10" Y="10">Withholding tax %CopyType%</LABEL><LABEL X="150" Y="10">%FormNo%</LABEL><LABEL X="10" Y="22">%WrName%</LABEL><LABEL X="110" Y="22">%WdName%</LABEL></HEADER>', 50, 297, GETDATE()),
('WTAX_PRINTFORMAT', 'LINE_DETAILS', 'Certificate tax', '<BODY><LABEL X="10" Y="%LineY1%">%TaxDesc%</LABEL><LABEL X="100" Y="%LineY1%">%DatePaid%</LABEL><LABEL X="140" Y="%LineY1%">%PaymentAmt%</LABEL><LABEL X="175" Y="%LineY1%">%TaxAmt%</LABEL></BODY>', 6, NULL, GETDATE()),
('WTAX_PRINTFORMAT', 'DOCUMENT_FOOTER', 'Certificate footer', '<FOOTER><LABEL X="120" Y="265">Total tax %TotalTax%</LABEL><LABEL X="10" Y="272">%TotalTaxWords%</LABEL></FOOTER></REPORT>', 30, NULL, GETDATE())
GO
-- The formula (clsFormulaPrint): the formula and product, the quantity asked, a row a product under its mix, the procedure.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('FORMULA_PRINT_FORMAT', 'DocumentHeader', 'Formula header', '<REPORT><HEADER><LABEL X="10" Y="10">Formula %Version%</LABEL><LABEL X="150" Y="10">%FormulaCode%</LABEL><LABEL X="150" Y="16">%Quantity% %UOMCode%</LABEL><LABEL X="10" Y="22">%ProductCode% %ProductDesc%</LABEL></HEADER>', 50, 297, GETDATE()),
('FORMULA_PRINT_FORMAT', 'MixLabel', 'Formula mix', '<BODY><LABEL X="10" Y="%LineY1%">%MixName%</LABEL></BODY>', 6, NULL, GETDATE()),
('FORMULA_PRINT_FORMAT', 'ProductLine', 'Formula line', '<BODY><LABEL X="15" Y="%LineY1%">%Product%</LABEL><LABEL X="50" Y="%LineY1%" WIDTH="80">%Description%</LABEL><LABEL X="135" Y="%LineY1%">%Quantity% %UOM%</LABEL><LABEL X="175" Y="%LineY1%">%FML_Percent%</LABEL></BODY>', 6, NULL, GETDATE()),
('FORMULA_PRINT_FORMAT', 'ProcedureLine', 'Formula step', '<BODY><LABEL X="15" Y="%LineY1%">%ProcCode%</LABEL><LABEL X="50" Y="%LineY1%" WIDTH="140">%RefDescription%</LABEL></BODY>', 6, NULL, GETDATE()),
('FORMULA_PRINT_FORMAT', 'DocumentFooter', 'Formula footer', '<FOOTER><LABEL X="10" Y="285">%PageNo%/%NumPages% %PrintedByName% %PrintWhen%</LABEL></FOOTER></REPORT>', 20, NULL, GETDATE())
GO
-- The batch pick job's slip (clsBatchPickJobPrint): the pick and its batch card, product and work centre bin, a row a product to pick.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('BATCH_PICK_JOB_PRINTING_FORMAT', 'DocumentHeader', 'Pick header', '<REPORT><HEADER><LABEL X="10" Y="10">Batch pick</LABEL><LABEL X="150" Y="10">%PickNo%</LABEL><LABEL X="150" Y="16">%BatchNumber%</LABEL><LABEL X="10" Y="22">%ProductCode% %ProductDesc%</LABEL><LABEL X="110" Y="22">%WIPLocation% %Notes%</LABEL></HEADER>', 50, 297, GETDATE()),
('BATCH_PICK_JOB_PRINTING_FORMAT', 'MixLabel', 'Pick mix', '<BODY><LABEL X="10" Y="%LineY1%">%MixName%</LABEL></BODY>', 6, NULL, GETDATE()),
('BATCH_PICK_JOB_PRINTING_FORMAT', 'LineDetail', 'Pick line', '<BODY><LABEL X="15" Y="%LineY1%">%Product%</LABEL><LABEL X="50" Y="%LineY1%" WIDTH="80">%Description%</LABEL><LABEL X="135" Y="%LineY1%">%Quantity% %UOM%</LABEL></BODY>', 6, NULL, GETDATE()),
('BATCH_PICK_JOB_PRINTING_FORMAT', 'DocumentFooter', 'Pick footer', '<FOOTER><LABEL X="10" Y="285">%PageNo% %PrintedByName% %PrintWhen%</LABEL></FOOTER></REPORT>', 20, NULL, GETDATE())
GO
-- The sales orders' bulk picking slip (clsBulkSalesPickSipPrint): the slip's number and date wanted, a row a bin and product to pick,
-- under it the orders it goes to, the summary.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('SALES_BULK_PICK_SLIP', 'DocumentHeader', 'Slip header', '<REPORT><HEADER><LABEL X="10" Y="10">Bulk pick %Reprint%</LABEL><LABEL X="150" Y="10">%SlipNumber%</LABEL><LABEL X="150" Y="16">%DateWanted%</LABEL><LABEL X="10" Y="22">%WarehouseDetails%</LABEL><LABEL X="110" Y="22">%DeliveryRunDetails%</LABEL></HEADER>', 50, 297, GETDATE()),
('SALES_BULK_PICK_SLIP', 'Bin Line', 'Slip bin', '<BODY><LABEL X="10" Y="%LineY1%">%BinLocationCode%</LABEL><LABEL X="40" Y="%LineY1%">%Product%</LABEL><LABEL X="75" Y="%LineY1%" WIDTH="80">%Description%</LABEL><LABEL X="165" Y="%LineY1%">%TotalQty%</LABEL></BODY>', 6, NULL, GETDATE()),
('SALES_BULK_PICK_SLIP', 'Order Line', 'Slip order', '<BODY><LABEL X="40" Y="%LineY1%">%OrderNo% %LineNo%</LABEL><LABEL X="165" Y="%LineY1%">%QtyShipped%</LABEL></BODY>', 5, NULL, GETDATE()),
('SALES_BULK_PICK_SLIP', 'SummaryLine', 'Slip summary', '<BODY><LABEL Y="%LineYPlus%" X="10">Orders %NumOrders% Items %NumItems%</LABEL></BODY>', 8, NULL, GETDATE()),
('SALES_BULK_PICK_SLIP', 'DocumentFooter', 'Slip footer', '<FOOTER><LABEL X="10" Y="285">%PageNo% %PrintedBy% %PrintWhen%</LABEL></FOOTER></REPORT>', 20, NULL, GETDATE())
GO
-- The manifest, its load plan and its dangerous-goods declaration (clsPrintManifest, landscape): the manifest's number, date, depots
-- and route, a row a consignment line (sender, receiver, goods, items and weight), the driver and vehicle; the DG declaration a row
-- a dangerous-goods line and the weights by unit.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('MANIFEST_PRINT_FORMAT', 'ManifestLineHaulHeader', 'Line-haul manifest header', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10">Manifest %RouteCode% %FromDepotName% - %ToDepotName%</LABEL><LABEL X="230" Y="10">%ManifestNumber%</LABEL><LABEL X="230" Y="16">%DateEntered% %PageNo%/%NumPages%</LABEL></HEADER>', 30, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'ManifestLocalHeader', 'Local manifest header', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10">Delivery manifest %RouteCode% %FromDepotName% - %ToDepotName%</LABEL><LABEL X="230" Y="10">%ManifestNumber%</LABEL><LABEL X="230" Y="16">%DateEntered% %PageNo%/%NumPages%</LABEL></HEADER>', 30, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'LoadPlanLineHaulHeader', 'Line-haul load plan header', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10">Load plan %RouteCode% %FromDepotName% - %ToDepotName%</LABEL><LABEL X="230" Y="10">%ManifestNumber%</LABEL><LABEL X="230" Y="16">%DateEntered% %PageNo%/%NumPages%</LABEL></HEADER>', 30, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'LoadPlanLocalHeader', 'Local load plan header', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10">Delivery load plan %RouteCode% %FromDepotName% - %ToDepotName%</LABEL><LABEL X="230" Y="10">%ManifestNumber%</LABEL><LABEL X="230" Y="16">%DateEntered% %PageNo%/%NumPages%</LABEL></HEADER>', 30, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'ManifestLine', 'Manifest line', '<BODY><LABEL X="10" Y="%LineY1%">%Consignment_Number%</LABEL><LABEL X="45" Y="%LineY1%">%SenderName%</LABEL><LABEL X="110" Y="%LineY1%">%ReceiverName%</LABEL><LABEL X="175" Y="%LineY1%">%FreightDesc% %Items_Integer% %Weight_Integer%</LABEL></BODY>', 6, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'ManifestFooter', 'Manifest footer', '<FOOTER><LABEL X="10" Y="%LineYF1%">%DriverName% %TruckNo% %Rego%</LABEL><LABEL X="200" Y="%LineYF1%">Weight %TotalWeight%</LABEL></FOOTER></REPORT>', 20, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'DangerousGoodsDecLineHaulHeader', 'DG declaration header', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10">DG declaration %FromDepotName% - %ToDepotName%</LABEL><LABEL X="230" Y="10">%ManifestNumber%</LABEL><LABEL X="230" Y="16">%DateEntered% %PageNo%/%NumPages%</LABEL></HEADER>', 30, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'DangerousGoodsDecLocalHeader', 'Local DG declaration header', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10">DG declaration %FromDepotName% - %ToDepotName%</LABEL><LABEL X="230" Y="10">%ManifestNumber%</LABEL><LABEL X="230" Y="16">%DateEntered% %PageNo%/%NumPages%</LABEL></HEADER>', 30, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'DangerousGoodsLine', 'DG line', '<BODY><LABEL X="10" Y="%LineY1%">%UNIDNumber% %ProperShippingDesc% %Class% %PackagingGroup%</LABEL><LABEL X="150" Y="%LineY1%">%PackageType% %NumPackages% %TotalQuantity%</LABEL><LABEL X="240" Y="%LineY1%">%ConNoteNumber%</LABEL></BODY>', 6, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'DangerousGoodsDecTotalQty', 'DG weights', '<BODY><LABEL X="150" Y="%LineYF1%">%TotalWeightKG% %TotalWeightLT%</LABEL></BODY>', 10, NULL, GETDATE()),
('MANIFEST_PRINT_FORMAT', 'DangerousGoodsDecFooter', 'DG footer', '<FOOTER><LABEL X="10" Y="200">%PrintedBy% %PrintWhen%</LABEL></FOOTER></REPORT>', 10, NULL, GETDATE())
GO
-- The driver's tally sheet of a local manifest (clsPrintManifestTallySheet): the manifest's number, date, driver and runs, a row an
-- account customer's and a COD customer's consignment.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('DRIVER_TALLY_PRINTING_FORMAT', 'DocumentHeader', 'Tally header', '<REPORT><HEADER><LABEL X="10" Y="10">Tally sheet</LABEL><LABEL X="150" Y="10">%ManifestNumber%</LABEL><LABEL X="150" Y="16">%ManifestDate%</LABEL><LABEL X="10" Y="22">%DriverName% %Fleets%</LABEL><LABEL X="110" Y="22">%DeliveryRunCodes%</LABEL></HEADER>', 40, 297, GETDATE()),
('DRIVER_TALLY_PRINTING_FORMAT', 'AccountCustomerLine', 'Account consignment', '<BODY><LABEL Y="%LineYPlus%" X="10">%ConsignmentNumber%</LABEL><LABEL Y="%LineYPlus%" X="45">%CustomerName%</LABEL><LABEL Y="%LineYPlus%" X="120">%ReceiverSuburb%</LABEL><LABEL Y="%LineYPlus%" X="170">%NumItems%</LABEL></BODY>', 6, NULL, GETDATE()),
('DRIVER_TALLY_PRINTING_FORMAT', 'CODCustomerLine', 'COD consignment', '<BODY><LABEL Y="%LineYPlus%" X="10">%ConsignmentNumber%</LABEL><LABEL Y="%LineYPlus%" X="45">%CustomerName%</LABEL><LABEL Y="%LineYPlus%" X="120">%InvoiceNo%</LABEL><LABEL Y="%LineYPlus%" X="170">%SalesInvTotal%</LABEL></BODY>', 6, NULL, GETDATE()),
('DRIVER_TALLY_PRINTING_FORMAT', 'DocumentFooter', 'Tally footer', '<FOOTER><LABEL X="10" Y="285">%PageNo%/%NumPages% %PrintedByName% %PrintWhen%</LABEL></FOOTER></REPORT>', 20, NULL, GETDATE())
GO

-- The laboratory test order (clsPrintPurchaseOrder, an order type with NumField1 3 and no format of its own): as the purchase order,
-- with a row a test.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES
('PURCH_ORD_LAB_TEST_PRINT_FORMAT', 'DOCUMENT_HEADER', 'Order header', '<REPORT><HEADER><LABEL X="10" Y="10">Laboratory test order</LABEL><LABEL X="150" Y="10">%OrderNo%</LABEL><LABEL X="150" Y="16">%OrderDate%</LABEL><LABEL X="10" Y="22">%CustDetails%</LABEL><LABEL X="110" Y="22">%DestinationDetails%</LABEL></HEADER>', 50, 297, NULL, GETDATE()),
('PURCH_ORD_LAB_TEST_PRINT_FORMAT', 'LINE_DETAILS', 'Order line', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode%</LABEL><LABEL X="45" Y="%LineY1%" WIDTH="90">%ProductDescription%</LABEL><LABEL X="140" Y="%LineY1%">%Quantity%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, NULL, 90, GETDATE()),
('PURCH_ORD_LAB_TEST_PRINT_FORMAT', 'LAB_TEST_LINE_DETAILS', 'Order test', '<BODY><LABEL X="10" Y="%LineY1%">%TestCode%</LABEL><LABEL X="45" Y="%LineY1%" WIDTH="90">%TestDesc%</LABEL><LABEL X="140" Y="%LineY1%">%Quantity%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, NULL, NULL, GETDATE()),
('PURCH_ORD_LAB_TEST_PRINT_FORMAT', 'DOCUMENT_FOOTER', 'Order footer', '<FOOTER><LABEL X="120" Y="265">Tax %TaxAmount%</LABEL><LABEL X="120" Y="272">Total %TotalOrder%</LABEL><LABEL X="10" Y="285">%PageNo%/%NumPages%</LABEL></FOOTER></REPORT>', 35, NULL, NULL, GETDATE())
GO
-- Text printed to PDF (clsCommonFunctions.PrintTextFileToPDF, the row whose Value names it, "Default" unless asked): a page a
-- wrapped part of the text (%Contents%), NumField1 and NumField2 the height and width the text is wrapped to.
INSERT INTO [Param] ([Param], [Code], [Description], [Value], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
('TEXT_TO_PDF_PRINT_FORMAT', 'DEFAULT', 'Text on A4', 'Default', '<REPORT><BODY><LABEL X="5" Y="5" WIDTH="200" HEIGHT="287" WRAP-TEXT="TRUE">%Contents%</LABEL></BODY></REPORT>', 287, 200, GETDATE())
GO
-- Stored statements of the driver's tally sheet (clsPrintManifestTallySheet, %ManifestID%): the manifest's header fields (its driver,
-- depot, delivery run, fleet, drops, consignments and weight) and a row a consignment on it, a COD customer's (trading terms
-- coded COD) apart from an account customer's, with the invoice it was charged on.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('prnTallySheetManifestPrintQuery',
    'SELECT M.[ID] AS [ManifestID], M.[ManifestNumber], M.[DateEntered] AS [ManifestDate], M.[Note], DRV.[Name] AS [DriverName],
        FD.[Name] AS [FromDepotName], FA.[Address] AS [FromDepotAddress], ISNULL(FA.[Suburb], '''') + '' '' + ISNULL(FA.[Postcode], '''') AS [FromDepotSubStatePost],
        DR.[Code] AS [DeliveryRunCodes], DR.[Description] AS [DeliveryRunDescs], F.[FleetNo] AS [FleetCodes], F.[RegistrationNo] AS [FleetRego],
        F.[WeightCapacity] AS [MaxWeight], SCR.[Name] AS [SubcontractorName],
        (SELECT COUNT(*) FROM [TMS_ManifestLine] ML WHERE ML.[ManifestID] = M.[ID]) AS [NumCons],
        (SELECT COUNT(DISTINCT C.[ReceiverName]) FROM [TMS_ManifestLine] ML INNER JOIN [TMS_Consignment] C ON C.[ID] = ML.[ConsignmentID] WHERE ML.[ManifestID] = M.[ID]) AS [NumDrops],
        (SELECT SUM(CL.[Weight]) FROM [TMS_ManifestLine] ML INNER JOIN [TMS_ConsignmentLine] CL ON CL.[ConsignmentID] = ML.[ConsignmentID] WHERE ML.[ManifestID] = M.[ID]) AS [TotalWeight]
    FROM [TMS_Manifest] M
    LEFT JOIN [TMS_Driver] DRV ON DRV.[ID] = M.[DriverID]
    LEFT JOIN [TMS_Depot] FD ON FD.[ID] = M.[FromDepotID]
    LEFT JOIN [Address] FA ON FA.[ID] = FD.[AddressID]
    LEFT JOIN [DeliveryRun] DR ON DR.[ID] = M.[DeliveryRunID]
    LEFT JOIN [Fleet] F ON F.[ID] = M.[FleetID]
    LEFT JOIN [TMS_Subcontractor] SC ON SC.[ID] = M.[SubcontractorID]
    LEFT JOIN [Creditor] SCR ON SCR.[ID] = SC.[CreditorID]
    WHERE M.[ID] = %ManifestID%',
    '', 0, GETDATE(), 0, 0, 0, 0, 'A manifest''s header fields for its driver''s tally sheet: %ManifestID% the manifest.', 'Tally sheet manifest')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('prnTallySheetConsignmentPrintQuery',
    'SELECT C.[Consignment_Number], C.[Consignment_Reference], C.[Instructions] AS [Consignment_Instructions], C.[PickupDate], C.[DeliveryDate],
        D.[DebtorNo], D.[DebtorName], RA.[Suburb] AS [ReceiverSuburb], T.[Description] AS [CODTerms],
        CASE WHEN T.[Code] = ''COD'' THEN 1 ELSE 0 END AS [IsCODCust], ISNULL(I.[InvoiceNo], '''') AS [SalesInvNo], ISNULL(I.[TotalAmount], 0) AS [SalesInvTotal],
        ISNULL((SELECT SUM(CL.[Items]) FROM [TMS_ConsignmentLine] CL WHERE CL.[ConsignmentID] = C.[ID]), 0) AS [NumItems]
    FROM [TMS_ManifestLine] ML
    INNER JOIN [TMS_Consignment] C ON C.[ID] = ML.[ConsignmentID]
    LEFT JOIN [Debtor] D ON D.[ID] = C.[DebtorID]
    LEFT JOIN [Param] T ON T.[ID] = D.[TermsID]
    LEFT JOIN [Address] RA ON RA.[ID] = C.[ReceiverAddressID]
    LEFT JOIN [FMS_InvoiceHeader] I ON I.[ID] = C.[InvoiceID]
    WHERE ML.[ManifestID] = %ManifestID%
    ORDER BY ML.[ID]',
    '', 0, GETDATE(), 0, 0, 0, 0, 'A manifest''s consignments for its driver''s tally sheet: %ManifestID% the manifest.', 'Tally sheet consignments')
GO

-- The print layouts loaded by name ([PrintingFormat]: Report the page markup lib/Print_Preview reads, sections stacked by their HEIGHT,
-- DATA the named column of the first statement's rows, a REPEAT section a row each; SQL_Statement the statements, each
-- <|START|=table>...<|END|>, whose %...% names the caller fills; %UserName% and %PrintedOn% are filled by clsPrinting).
-- The consignment note (clsConsignmentPrint: PrintConsignment as tms_consignment, PrintConsignmentToPdf): the consignment's number,
-- date, reference, sender, receiver and freight type, a row a line, its instructions.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('TMS_Consignment',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Consignment note</LABEL><DATA X="150" Y="10">Consignment_Number</DATA><DATA X="150" Y="16" FORMAT="d">Consignment_Date</DATA><DATA X="150" Y="22">Consignment_Reference</DATA><DATA X="10" Y="22">SenderName</DATA><DATA X="80" Y="22">ReceiverName</DATA><DATA X="10" Y="40">FreightType</DATA><PICTURE X="80" Y="8" WIDTH="60" HEIGHT="12">BARCODE_NUMBER</PICTURE></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">Reference</DATA><DATA X="50" Y="0" WIDTH="90">Description</DATA><DATA X="145" Y="0">Items</DATA><DATA X="170" Y="0">Weight</DATA></BODY><FOOTER HEIGHT="47"><DATA X="10" Y="5" WIDTH="190" HEIGHT="20" WRAP-TEXT="TRUE">Instructions</DATA><LABEL X="10" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Consignment>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], C.[Consignment_Date], C.[CustomerReference], C.[SenderName], C.[ReceiverName], C.[Instructions], F.[Description] AS [FreightType], L.[Reference], L.[Description], L.[Items], L.[Weight] FROM [TMS_Consignment] C LEFT JOIN [Param] F ON F.[ID] = C.[FreightTypeID] LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] WHERE C.[ID] = %consignmentid% ORDER BY L.[LineNumber]<|END|>', GETDATE())
GO
-- The online pickup request (clsConsignmentPrint.PrintOnline_Pickup_RequestToPDF when the WEB default asks for it).
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Online_Pickup_Request',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Pickup request</LABEL><DATA X="150" Y="10">Consignment_Number</DATA><DATA X="150" Y="16" FORMAT="d">Consignment_Date</DATA><DATA X="150" Y="22">Consignment_Reference</DATA><DATA X="10" Y="22">SenderName</DATA><DATA X="80" Y="22">ReceiverName</DATA><DATA X="10" Y="40">FreightType</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">Reference</DATA><DATA X="50" Y="0" WIDTH="90">Description</DATA><DATA X="145" Y="0">Items</DATA><DATA X="170" Y="0">Weight</DATA></BODY><FOOTER HEIGHT="47"><DATA X="10" Y="5" WIDTH="190" HEIGHT="20" WRAP-TEXT="TRUE">Instructions</DATA><LABEL X="10" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Consignment>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], C.[Consignment_Date], C.[CustomerReference], C.[SenderName], C.[ReceiverName], C.[Instructions], F.[Description] AS [FreightType], L.[Reference], L.[Description], L.[Items], L.[Weight] FROM [TMS_Consignment] C LEFT JOIN [Param] F ON F.[ID] = C.[FreightTypeID] LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] WHERE C.[ID] = %consignmentid% ORDER BY L.[LineNumber]<|END|>', GETDATE())
GO
-- The return request (clsConsignmentPrint.PrintConsignReturnRequest): the request's number, date, parties and lines.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('TMS_Consignment_ReturnRequest',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Return request</LABEL><DATA X="150" Y="10">Consignment_Number</DATA><DATA X="150" Y="16" FORMAT="d">Consignment_Date</DATA><DATA X="150" Y="22">Consignment_Reference</DATA><DATA X="10" Y="22">SenderName</DATA><DATA X="80" Y="22">ReceiverName</DATA><DATA X="10" Y="40">FreightType</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">Reference</DATA><DATA X="50" Y="0" WIDTH="90">Description</DATA><DATA X="145" Y="0">Items</DATA><DATA X="170" Y="0">Weight</DATA></BODY><FOOTER HEIGHT="47"><DATA X="10" Y="5" WIDTH="190" HEIGHT="20" WRAP-TEXT="TRUE">Instructions</DATA><LABEL X="10" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Consignment>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], C.[Consignment_Date], C.[CustomerReference], C.[SenderName], C.[ReceiverName], C.[Instructions], F.[Description] AS [FreightType], L.[Reference], L.[Description], L.[Items], L.[Weight] FROM [TMS_CNPickupRequest] C LEFT JOIN [Param] F ON F.[ID] = C.[FreightTypeID] LEFT JOIN [TMS_CNPickupRequestLine] L ON L.[ConsignmentID] = C.[ID] WHERE C.[ID] = %consignmentid% ORDER BY L.[LineNumber]<|END|>', GETDATE())
GO
-- The web consignment and its copy (clsConsignmentPrintWeb.PrintConsignment, PrintConsignmentToPDF).
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('webconsignment',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Consignment note</LABEL><DATA X="150" Y="10">Consignment_Number</DATA><DATA X="150" Y="16" FORMAT="d">Consignment_Date</DATA><DATA X="150" Y="22">Consignment_Reference</DATA><DATA X="10" Y="22">SenderName</DATA><DATA X="80" Y="22">ReceiverName</DATA><DATA X="10" Y="40">FreightType</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">Reference</DATA><DATA X="50" Y="0" WIDTH="90">Description</DATA><DATA X="145" Y="0">Items</DATA><DATA X="170" Y="0">Weight</DATA></BODY><FOOTER HEIGHT="47"><DATA X="10" Y="5" WIDTH="190" HEIGHT="20" WRAP-TEXT="TRUE">Instructions</DATA><LABEL X="10" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Consignment>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], C.[Consignment_Date], C.[CustomerReference], C.[SenderName], C.[ReceiverName], C.[Instructions], F.[Description] AS [FreightType], L.[Reference], L.[Description], L.[Items], L.[Weight] FROM [TMS_Consignment] C LEFT JOIN [Param] F ON F.[ID] = C.[FreightTypeID] LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] WHERE C.[ID] = %consignmentid% ORDER BY L.[LineNumber]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('webconsignmentcopy',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Consignment note - copy</LABEL><DATA X="150" Y="10">Consignment_Number</DATA><DATA X="150" Y="16" FORMAT="d">Consignment_Date</DATA><DATA X="150" Y="22">Consignment_Reference</DATA><DATA X="10" Y="22">SenderName</DATA><DATA X="80" Y="22">ReceiverName</DATA><DATA X="10" Y="40">FreightType</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">Reference</DATA><DATA X="50" Y="0" WIDTH="90">Description</DATA><DATA X="145" Y="0">Items</DATA><DATA X="170" Y="0">Weight</DATA></BODY><FOOTER HEIGHT="47"><DATA X="10" Y="5" WIDTH="190" HEIGHT="20" WRAP-TEXT="TRUE">Instructions</DATA><LABEL X="10" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Consignment>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], C.[Consignment_Date], C.[CustomerReference], C.[SenderName], C.[ReceiverName], C.[Instructions], F.[Description] AS [FreightType], L.[Reference], L.[Description], L.[Items], L.[Weight] FROM [TMS_Consignment] C LEFT JOIN [Param] F ON F.[ID] = C.[FreightTypeID] LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] WHERE C.[ID] = %consignmentid% ORDER BY L.[LineNumber]<|END|>', GETDATE())
GO
-- The consignment quote (clsCNQuotePrinting.PrintQuote) and the web quote (clsConsignmentPrintWeb.PrintWebQuote, PrintWebQuoteToPDF): the code
-- fills the consignment's number, parties and totals and its numbered line and charge slots (priced for the consignment quote)
-- from the tables named here.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('ConsignmentQuote',
    '<REPORT WIDTH="210" HEIGHT="297"><BODY><LABEL X="10" Y="10">Quotation</LABEL><LABEL X="150" Y="10">%Consignment_Number%</LABEL><LABEL X="150" Y="16">%Consignment_Date%</LABEL><LABEL X="10" Y="16">%CompanyInfo.CompanyInformation% %CompanyInfo.ABN%</LABEL><LABEL X="10" Y="22">%HeaderChargeTo%</LABEL><LABEL X="10" Y="28">%HeaderSender%</LABEL><LABEL X="80" Y="28">%HeaderReceiver%</LABEL><LABEL X="10" Y="50">%Reference1%</LABEL><LABEL X="40" Y="50" WIDTH="65">%Description1%</LABEL><LABEL X="110" Y="50">%Items1%</LABEL><LABEL X="125" Y="50">%Consignment.Weight1%</LABEL><LABEL X="150" Y="50">%Consignment.Price1%</LABEL><LABEL X="175" Y="50">%Consignment.LineTotal1%</LABEL><LABEL X="10" Y="56">%Reference2%</LABEL><LABEL X="40" Y="56" WIDTH="65">%Description2%</LABEL><LABEL X="110" Y="56">%Items2%</LABEL><LABEL X="125" Y="56">%Consignment.Weight2%</LABEL><LABEL X="150" Y="56">%Consignment.Price2%</LABEL><LABEL X="175" Y="56">%Consignment.LineTotal2%</LABEL><LABEL X="10" Y="62">%Reference3%</LABEL><LABEL X="40" Y="62" WIDTH="65">%Description3%</LABEL><LABEL X="110" Y="62">%Items3%</LABEL><LABEL X="125" Y="62">%Consignment.Weight3%</LABEL><LABEL X="150" Y="62">%Consignment.Price3%</LABEL><LABEL X="175" Y="62">%Consignment.LineTotal3%</LABEL><LABEL X="10" Y="68">%Reference4%</LABEL><LABEL X="40" Y="68" WIDTH="65">%Description4%</LABEL><LABEL X="110" Y="68">%Items4%</LABEL><LABEL X="125" Y="68">%Consignment.Weight4%</LABEL><LABEL X="150" Y="68">%Consignment.Price4%</LABEL><LABEL X="175" Y="68">%Consignment.LineTotal4%</LABEL><LABEL X="10" Y="74">%Reference5%</LABEL><LABEL X="40" Y="74" WIDTH="65">%Description5%</LABEL><LABEL X="110" Y="74">%Items5%</LABEL><LABEL X="125" Y="74">%Consignment.Weight5%</LABEL><LABEL X="150" Y="74">%Consignment.Price5%</LABEL><LABEL X="175" Y="74">%Consignment.LineTotal5%</LABEL><LABEL X="10" Y="80">%Reference6%</LABEL><LABEL X="40" Y="80" WIDTH="65">%Description6%</LABEL><LABEL X="110" Y="80">%Items6%</LABEL><LABEL X="125" Y="80">%Consignment.Weight6%</LABEL><LABEL X="150" Y="80">%Consignment.Price6%</LABEL><LABEL X="175" Y="80">%Consignment.LineTotal6%</LABEL><LABEL X="50" Y="98">%ExtraCharges.Description1%</LABEL><LABEL X="170" Y="98">%ExtraCharges.Total1%</LABEL><LABEL X="50" Y="104">%ExtraCharges.Description2%</LABEL><LABEL X="170" Y="104">%ExtraCharges.Total2%</LABEL><LABEL X="50" Y="110">%ExtraCharges.Description3%</LABEL><LABEL X="170" Y="110">%ExtraCharges.Total3%</LABEL><LABEL X="10" Y="130">%Instructions%</LABEL><LABEL X="120" Y="250">Weight %LinesTotal.TotalWeight%</LABEL><LABEL X="120" Y="258">Subtotal %Consignment.SubTotal%</LABEL><LABEL X="120" Y="264">Charges %Consignment.ExtraCharges%</LABEL><LABEL X="120" Y="270">Tax %Consignment.Tax%</LABEL><LABEL X="120" Y="276">Total %Consignment.Total%</LABEL><LABEL X="10" Y="285">%PageNo%</LABEL></BODY></REPORT>',
    '<|START|=Consignment>SELECT C.[Consignment_Number], C.[Consignment_Reference], C.[Consignment_Date], D.[DebtorName] AS [HeaderChargeTo], C.[Instructions], C.[SenderName] AS [HeaderSender], C.[ReceiverName] AS [HeaderReceiver], S.[Description] AS [SalesmanName], C.[SubTotal], C.[ExtraCharges], C.[Tax], C.[Total], L.[Reference], L.[Items], L.[Pallets], M.[Code] AS [CommodityCode], L.[Description], L.[Weight], L.[Height], L.[Width], L.[Length], L.[Cubic], L.[LineTotal] FROM [TMS_Consignment] C LEFT JOIN [Debtor] D ON D.[ID] = C.[DebtorID] LEFT JOIN [Param] S ON S.[ID] = C.[SalesmanID] LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] LEFT JOIN [Param] M ON M.[ID] = L.[CommodityID] WHERE C.[ID] = %cnquoteid% ORDER BY L.[LineNumber]<|END|><|START|=CompanyInfo>SELECT MAX([Name]) AS [CompanyInformation], MAX([ABN]) AS [Company_ABN] FROM [CompanyInfo]<|END|><|START|=LinesTotal>SELECT SUM([Weight]) AS [TotalWeight], SUM([Cubic]) AS [TotalCubic] FROM [TMS_ConsignmentLine] WHERE [ConsignmentID] = %cnquoteid%<|END|><|START|=ExtraCharges>SELECT [Description], [Total] FROM [TMS_ConsignmentExtraCharges] WHERE [ConsignmentID] = %cnquoteid% ORDER BY [Priority]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('WebConsignment_Quote',
    '<REPORT WIDTH="210" HEIGHT="297"><BODY><LABEL X="10" Y="10">Quotation</LABEL><LABEL X="150" Y="10">%Consignment_Number%</LABEL><LABEL X="150" Y="16">%Consignment_Date%</LABEL><LABEL X="10" Y="16">%CompanyInfo.CompanyInformation% %CompanyInfo.ABN%</LABEL><LABEL X="10" Y="22">%HeaderChargeTo%</LABEL><LABEL X="10" Y="28">%HeaderSender%</LABEL><LABEL X="80" Y="28">%HeaderReceiver%</LABEL><LABEL X="10" Y="50">%Reference1%</LABEL><LABEL X="40" Y="50" WIDTH="65">%Description1%</LABEL><LABEL X="110" Y="50">%Items1%</LABEL><LABEL X="125" Y="50">%Consignment.Weight1%</LABEL><LABEL X="10" Y="56">%Reference2%</LABEL><LABEL X="40" Y="56" WIDTH="65">%Description2%</LABEL><LABEL X="110" Y="56">%Items2%</LABEL><LABEL X="125" Y="56">%Consignment.Weight2%</LABEL><LABEL X="10" Y="62">%Reference3%</LABEL><LABEL X="40" Y="62" WIDTH="65">%Description3%</LABEL><LABEL X="110" Y="62">%Items3%</LABEL><LABEL X="125" Y="62">%Consignment.Weight3%</LABEL><LABEL X="10" Y="68">%Reference4%</LABEL><LABEL X="40" Y="68" WIDTH="65">%Description4%</LABEL><LABEL X="110" Y="68">%Items4%</LABEL><LABEL X="125" Y="68">%Consignment.Weight4%</LABEL><LABEL X="10" Y="74">%Reference5%</LABEL><LABEL X="40" Y="74" WIDTH="65">%Description5%</LABEL><LABEL X="110" Y="74">%Items5%</LABEL><LABEL X="125" Y="74">%Consignment.Weight5%</LABEL><LABEL X="10" Y="80">%Reference6%</LABEL><LABEL X="40" Y="80" WIDTH="65">%Description6%</LABEL><LABEL X="110" Y="80">%Items6%</LABEL><LABEL X="125" Y="80">%Consignment.Weight6%</LABEL><LABEL X="50" Y="98">%ExtraCharges.Description1%</LABEL><LABEL X="170" Y="98">%ExtraCharges.Total1%</LABEL><LABEL X="50" Y="104">%ExtraCharges.Description2%</LABEL><LABEL X="170" Y="104">%ExtraCharges.Total2%</LABEL><LABEL X="50" Y="110">%ExtraCharges.Description3%</LABEL><LABEL X="170" Y="110">%ExtraCharges.Total3%</LABEL><LABEL X="10" Y="130">%Instructions%</LABEL><LABEL X="120" Y="250">Weight %LinesTotal.TotalWeight%</LABEL><LABEL X="120" Y="258">Subtotal %Consignment.SubTotal%</LABEL><LABEL X="120" Y="264">Charges %Consignment.ExtraCharges%</LABEL><LABEL X="120" Y="270">Tax %Consignment.Tax%</LABEL><LABEL X="120" Y="276">Total %Consignment.Total%</LABEL><LABEL X="10" Y="285">%PageNo%</LABEL></BODY></REPORT>',
    '<|START|=Consignment>SELECT C.[Consignment_Number], C.[Consignment_Reference], C.[Consignment_Date], D.[DebtorName] AS [HeaderChargeTo], C.[Instructions], C.[SenderName] AS [HeaderSender], C.[ReceiverName] AS [HeaderReceiver], S.[Description] AS [SalesmanName], C.[SubTotal], C.[ExtraCharges], C.[Tax], C.[Total], L.[Reference], L.[Items], L.[Pallets], M.[Code] AS [CommodityCode], L.[Description], L.[Weight], L.[Height], L.[Width], L.[Length], L.[Cubic], L.[LineTotal] FROM [TMS_Consignment] C LEFT JOIN [Debtor] D ON D.[ID] = C.[DebtorID] LEFT JOIN [Param] S ON S.[ID] = C.[SalesmanID] LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] LEFT JOIN [Param] M ON M.[ID] = L.[CommodityID] WHERE C.[ID] = %connoteid% ORDER BY L.[LineNumber]<|END|><|START|=CompanyInfo>SELECT MAX([Name]) AS [CompanyInformation], MAX([ABN]) AS [Company_ABN] FROM [CompanyInfo]<|END|><|START|=LinesTotal>SELECT SUM([Weight]) AS [TotalWeight], SUM([Cubic]) AS [TotalCubic] FROM [TMS_ConsignmentLine] WHERE [ConsignmentID] = %connoteid%<|END|><|START|=ExtraCharges>SELECT [Description], [Total] FROM [TMS_ConsignmentExtraCharges] WHERE [ConsignmentID] = %connoteid% ORDER BY [Priority]<|END|>', GETDATE())
GO
-- The manual invoice (clsManualInvoicePrint, clsTMSInvoicePrint_Detail.PrintInvoice_Manual): its title by record type, number, date and
-- customer, a row a line, its tax and total.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('TMS_ManualInvoice',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><DATA X="10" Y="10">Title</DATA><DATA X="150" Y="10">InvoiceNo</DATA><DATA X="150" Y="16" FORMAT="d">InvoiceDate</DATA><DATA X="150" Y="22">CustCode</DATA><DATA X="10" Y="22">CustName</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">Qty</DATA><DATA X="30" Y="0" WIDTH="130">Notes</DATA><DATA X="170" Y="0" FORMAT="0.00">Amount</DATA></BODY><FOOTER HEIGHT="47"><LABEL X="120" Y="10">Tax</LABEL><DATA X="150" Y="10" FORMAT="0.00">TotalTax</DATA><LABEL X="120" Y="16">Total</LABEL><DATA X="150" Y="16" FORMAT="0.00">TotalAmount</DATA><PAGENO X="10" Y="35"/></FOOTER></REPORT>',
    '<|START|=Invoice>SELECT CASE P.[NumField1] WHEN %type_enum_creditnotes% THEN ''Credit note'' WHEN %type_enum_quote% THEN ''Quote'' ELSE ''Tax invoice'' END AS [Title], H.[InvoiceNo], H.[DateField1] AS [InvoiceDate], H.[CustCode], H.[CustName], H.[TotalTax], H.[TotalAmount], L.[Qty], L.[Notes], L.[Amount] FROM [FMS_InvoiceHeader] H LEFT JOIN [Param] P ON P.[ID] = H.[Type_InvCred] LEFT JOIN [FMS_InvoiceLines] L ON L.[InvoiceHeaderID] = H.[ID] WHERE H.[ID] = %invoiceid% ORDER BY L.[LineID]<|END|>', GETDATE())
GO
-- The recipient created tax invoice of a driver's payment (clsDriverPaymt.PrintPaymentToPDF, %DriverPaymtID%), a subcontractor's payment
-- (clsSubcontractorPayment.PrintPaymentToPDF, %SubcontractorPaymentID%) and a creditor's invoice (clsCreditorInvoice.PrintInvoiceToPDF,
-- %InvoiceID%): each caller names its own document, the others' names stay quoted and match nothing.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('FMS_RecipientCreatedInvoice',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Recipient created tax invoice</LABEL><DATA X="150" Y="10">DocumentNo</DATA><DATA X="150" Y="16" FORMAT="d">DocumentDate</DATA><DATA X="10" Y="22">PayeeName</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0" WIDTH="150">Description</DATA><DATA X="170" Y="0">LineAmount</DATA></BODY><FOOTER HEIGHT="47"><LABEL X="120" Y="10">Tax</LABEL><DATA X="150" Y="10" FORMAT="0.00">TotalTax</DATA><LABEL X="120" Y="16">Total</LABEL><DATA X="150" Y="16" FORMAT="0.00">TotalAmount</DATA><PAGENO X="10" Y="35"/></FOOTER></REPORT>',
    '<|START|=Payment>SELECT H.[PaymentNo] AS [DocumentNo], H.[PaymentDate] AS [DocumentDate], R.[Name] AS [PayeeName], H.[TotalTax], H.[TotalAmount], D.[LineNotes] AS [Description], D.[LineTotalCost] AS [LineAmount] FROM [TMS_DriverPaymtHeader] H LEFT JOIN [TMS_Driver] R ON R.[ID] = H.[DriverID] LEFT JOIN [TMS_DriverPaymtDetail] D ON D.[DriverPaymtHeaderID] = H.[ID] WHERE CAST(H.[ID] AS NVARCHAR(20)) = ''%DriverPaymtID%'' UNION ALL SELECT H.[PaymentNo], H.[PaymentDate], C.[Name], H.[TotalTax], H.[TotalAmount], D.[LineNotes], D.[LineTotalCost] FROM [SubcontractorPaymentHeader] H LEFT JOIN [TMS_Subcontractor] S ON S.[ID] = H.[SubcontractorID] LEFT JOIN [Creditor] C ON C.[ID] = S.[CreditorID] LEFT JOIN [SubcontractorPaymentDetail] D ON D.[SubcontractorPaymentHeaderID] = H.[ID] WHERE CAST(H.[ID] AS NVARCHAR(20)) = ''%SubcontractorPaymentID%'' UNION ALL SELECT I.[InvoiceNo], I.[InvoiceDate], C.[Name], I.[TaxAmount], I.[GrossAmount], I.[Notes], CAST(I.[NettAmount] AS NVARCHAR(30)) FROM [FMS_CreditorInvoice] I LEFT JOIN [Creditor] C ON C.[ID] = I.[CreditorID] WHERE CAST(I.[ID] AS NVARCHAR(20)) = ''%InvoiceID%''<|END|>', GETDATE())
GO
-- The web batch summary (clsPrintWebBatch): the batch's number and date, a row a consignment in it.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('WebBatchSummary',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Web batch</LABEL><DATA X="150" Y="10">WebBatchNumber</DATA><DATA X="150" Y="16" FORMAT="d">DateCreated</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">Consignment_Number</DATA><DATA X="50" Y="0" WIDTH="90">ReceiverName</DATA><DATA X="145" Y="0">TotalItems</DATA><DATA X="170" Y="0">TotalWeight</DATA></BODY><FOOTER HEIGHT="47"><LABEL X="10" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Batch>SELECT B.[WebBatchNumber], B.[DateCreated], C.[Consignment_Number], C.[ReceiverName], C.[TotalItems], C.[TotalWeight] FROM [TMS_CNWebBatch] B LEFT JOIN [TMS_CNWebBatchLine] L ON L.[TMS_CNWebBatchID] = B.[ID] LEFT JOIN [TMS_Consignment] C ON C.[ID] = L.[ConsignmentID] WHERE B.[ID] = %WebBatchID% ORDER BY C.[Consignment_Number]<|END|>', GETDATE())
GO
-- The CRM note (clsCRM_Notes.Print): its number, date, debtor, contact and status; the code fills %DETAIL% with the note's text
-- wrapped to 196 x 237 mm a page.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('CRM_Report',
    '<REPORT WIDTH="210" HEIGHT="297"><BODY><LABEL X="10" Y="10">Note</LABEL><LABEL X="150" Y="10">%TxnNo%</LABEL><LABEL X="150" Y="16">%TxnDate%</LABEL><LABEL X="10" Y="16">%DebtorName% %Contact%</LABEL><LABEL X="10" Y="22">%Reference% %CategoryName% %Status% %ProgStatus% %CodeDescription%</LABEL><LABEL X="7" Y="34" WIDTH="196" HEIGHT="240" FONT-SIZE="8" WRAP-TEXT="TRUE">%DETAIL%</LABEL><LABEL X="10" Y="285">%PageNo% %Username% %PrintedOn%</LABEL></BODY></REPORT>',
    '<|START|=Note>SELECT N.[TxnNo], N.[TxnDate], N.[IsProspect], N.[Reference], N.[Contact], D.[DebtorName], C.[Description] AS [CategoryName], G.[Description] AS [ProgressionStatus], S.[Description] AS [Status], K.[Description] AS [CodeDescription], GETDATE() AS [PrintedOn] FROM [CRM_Notes] N LEFT JOIN [Debtor] D ON D.[ID] = N.[DebtorID] LEFT JOIN [Param] C ON C.[ID] = N.[CategoryID] LEFT JOIN [Param] G ON G.[ID] = N.[ProgressionStatusID] LEFT JOIN [Param] S ON S.[ID] = N.[StatusID] LEFT JOIN [Param] K ON K.[ID] = N.[CodeID] WHERE N.[ID] = %NotesID%<|END|>', GETDATE())
GO
-- An audit log entry (clsAuditLog.Print): who, when, from where and what, and the entry's description (%Description%, wrapped
-- by the code to 196 x 237 mm a page); the action's name is EnumAuditLog_Action's.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('AuditLog_Detail',
    '<REPORT WIDTH="210" HEIGHT="297"><BODY><LABEL X="10" Y="10">Audit log</LABEL><LABEL X="150" Y="10">%AuditTime%</LABEL><LABEL X="10" Y="16">%CompanyInformation%</LABEL><LABEL X="10" Y="22">%Username%</LABEL><LABEL X="80" Y="22">%AuditSource%</LABEL><LABEL X="150" Y="22">%ActionDesc%</LABEL><LABEL X="7" Y="34" WIDTH="196" HEIGHT="240" WRAP-TEXT="TRUE">%Description%</LABEL><LABEL X="10" Y="285">%PageNo% %UserName% %PrintedOn%</LABEL></BODY></REPORT>',
    '<|START|=AuditLog>SELECT U.[Username], A.[AuditTime], S.[Description] AS [AuditSource], CASE A.[ActionEnum] WHEN 1 THEN ''Entry'' WHEN 2 THEN ''Edit'' WHEN 3 THEN ''View'' WHEN 4 THEN ''Delete'' WHEN 5 THEN ''Print'' WHEN 6 THEN ''Export'' WHEN 7 THEN ''Open form'' WHEN 8 THEN ''Close form'' WHEN 9 THEN ''Cancel'' WHEN 10 THEN ''Void'' WHEN 11 THEN ''Reinstate'' WHEN 12 THEN ''Create journal'' WHEN 13 THEN ''Preview journal'' WHEN 14 THEN ''Cancel journal'' WHEN 15 THEN ''Approve'' WHEN 16 THEN ''Open'' WHEN 17 THEN ''Closed'' WHEN 18 THEN ''Change status'' WHEN 19 THEN ''Cancel posted journal'' WHEN 20 THEN ''Allocated to scanners'' WHEN 21 THEN ''Pick job completed'' WHEN 22 THEN ''Despatched'' WHEN 23 THEN ''Delivered'' WHEN 24 THEN ''Reverse despatched'' WHEN 25 THEN ''Reprint'' WHEN 26 THEN ''Unallocated to scanners'' WHEN 27 THEN ''Reverse pick'' WHEN 28 THEN ''Added to bulk pick'' WHEN 29 THEN ''Removed from bulk pick'' WHEN 30 THEN ''Pick job generated'' WHEN 31 THEN ''Label verification'' WHEN 32 THEN ''Full database refresh'' END AS [ActionDesc] FROM [AuditLog] A LEFT JOIN [User] U ON U.[ID] = A.[UserID] LEFT JOIN [Param] S ON S.[Param] = ''AUDIT_SOURCE'' AND S.[NumField1] = A.[SourceEnum] WHERE A.[ID] = %AuditLogID%<|END|><|START|=Company>SELECT MAX([Name]) AS [CompanyInformation] FROM [CompanyInfo]<|END|>', GETDATE())
GO
-- The support note's printouts (clsSupport_Notes: Print, PrintSpecification, PrintQuote, PrintNotification): its number, date, debtor,
-- contact and description, a row a line.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Support_Report',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Support note</LABEL><DATA X="150" Y="10">TxnNo</DATA><DATA X="150" Y="16" FORMAT="d">TxnDate</DATA><DATA X="10" Y="22">DebtorName</DATA><DATA X="80" Y="22">Contact</DATA><DATA X="10" Y="32" WIDTH="190" HEIGHT="15" WRAP-TEXT="TRUE">NoteDescription</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0" WIDTH="140">LineDetail</DATA><DATA X="150" Y="0">Hours</DATA><DATA X="170" Y="0" FORMAT="0.00">Extension</DATA></BODY><FOOTER HEIGHT="47"><PAGENO X="10" Y="35"/><LABEL X="30" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Note>SELECT N.[TxnNo], N.[TxnDate], D.[DebtorName], N.[Contact], N.[NoteDescription], L.[LineDetail], L.[Hours], L.[Extension] FROM [Support_Notes] N LEFT JOIN [Debtor] D ON D.[ID] = N.[DebtorID] LEFT JOIN [SupportLine] L ON L.[SupportNoteID] = N.[ID] WHERE N.[ID] = %NotesID% ORDER BY L.[ID]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Support_Specification',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Specification</LABEL><DATA X="150" Y="10">TxnNo</DATA><DATA X="150" Y="16" FORMAT="d">TxnDate</DATA><DATA X="10" Y="22">DebtorName</DATA><DATA X="80" Y="22">Contact</DATA><DATA X="10" Y="32" WIDTH="190" HEIGHT="15" WRAP-TEXT="TRUE">NoteDescription</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0" WIDTH="140">LineDetail</DATA><DATA X="150" Y="0">Hours</DATA><DATA X="170" Y="0" FORMAT="0.00">Extension</DATA></BODY><FOOTER HEIGHT="47"><PAGENO X="10" Y="35"/><LABEL X="30" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Note>SELECT N.[TxnNo], N.[TxnDate], D.[DebtorName], N.[Contact], N.[NoteDescription], L.[LineDetail], L.[Hours], L.[Extension] FROM [Support_Notes] N LEFT JOIN [Debtor] D ON D.[ID] = N.[DebtorID] LEFT JOIN [SupportLine] L ON L.[SupportNoteID] = N.[ID] WHERE N.[ID] = %NotesID% ORDER BY L.[ID]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Support_Quote',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Quotation</LABEL><DATA X="150" Y="10">TxnNo</DATA><DATA X="150" Y="16" FORMAT="d">TxnDate</DATA><DATA X="10" Y="22">DebtorName</DATA><DATA X="80" Y="22">Contact</DATA><DATA X="10" Y="32" WIDTH="190" HEIGHT="15" WRAP-TEXT="TRUE">NoteDescription</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0" WIDTH="140">LineDetail</DATA><DATA X="150" Y="0">Hours</DATA><DATA X="170" Y="0" FORMAT="0.00">Extension</DATA></BODY><FOOTER HEIGHT="47"><PAGENO X="10" Y="35"/><LABEL X="30" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Note>SELECT N.[TxnNo], N.[TxnDate], D.[DebtorName], N.[Contact], N.[NoteDescription], L.[LineDetail], L.[Hours], L.[Extension] FROM [Support_Notes] N LEFT JOIN [Debtor] D ON D.[ID] = N.[DebtorID] LEFT JOIN [SupportLine] L ON L.[SupportNoteID] = N.[ID] WHERE N.[ID] = %NotesID% ORDER BY L.[ID]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Support_Notification_Live',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Notification</LABEL><DATA X="150" Y="10">TxnNo</DATA><DATA X="150" Y="16" FORMAT="d">TxnDate</DATA><DATA X="10" Y="22">DebtorName</DATA><DATA X="80" Y="22">Contact</DATA><DATA X="10" Y="32" WIDTH="190" HEIGHT="15" WRAP-TEXT="TRUE">NoteDescription</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0" WIDTH="140">LineDetail</DATA><DATA X="150" Y="0">Hours</DATA><DATA X="170" Y="0" FORMAT="0.00">Extension</DATA></BODY><FOOTER HEIGHT="47"><PAGENO X="10" Y="35"/><LABEL X="30" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Note>SELECT N.[TxnNo], N.[TxnDate], D.[DebtorName], N.[Contact], N.[NoteDescription], L.[LineDetail], L.[Hours], L.[Extension] FROM [Support_Notes] N LEFT JOIN [Debtor] D ON D.[ID] = N.[DebtorID] LEFT JOIN [SupportLine] L ON L.[SupportNoteID] = N.[ID] WHERE N.[ID] = %NotesID% ORDER BY L.[ID]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Support_Notification_Test',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10">Notification (test system)</LABEL><DATA X="150" Y="10">TxnNo</DATA><DATA X="150" Y="16" FORMAT="d">TxnDate</DATA><DATA X="10" Y="22">DebtorName</DATA><DATA X="80" Y="22">Contact</DATA><DATA X="10" Y="32" WIDTH="190" HEIGHT="15" WRAP-TEXT="TRUE">NoteDescription</DATA></HEADER><BODY HEIGHT="200" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0" WIDTH="140">LineDetail</DATA><DATA X="150" Y="0">Hours</DATA><DATA X="170" Y="0" FORMAT="0.00">Extension</DATA></BODY><FOOTER HEIGHT="47"><PAGENO X="10" Y="35"/><LABEL X="30" Y="35">%PrintedOn% %UserName%</LABEL></FOOTER></REPORT>',
    '<|START|=Note>SELECT N.[TxnNo], N.[TxnDate], D.[DebtorName], N.[Contact], N.[NoteDescription], L.[LineDetail], L.[Hours], L.[Extension] FROM [Support_Notes] N LEFT JOIN [Debtor] D ON D.[ID] = N.[DebtorID] LEFT JOIN [SupportLine] L ON L.[SupportNoteID] = N.[ID] WHERE N.[ID] = %NotesID% ORDER BY L.[ID]<|END|>', GETDATE())
GO
-- The proof of delivery (clsPODPrint): sections the code stacks and fills (HEADER with the driver, receiver, date, page and signature,
-- CONS_HEAD a consignment, CONS_LINE its pallets or cartons, SPACE_1LINE, FOOTER); REPORT's HEIGHT is the page height.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('TMS_POD',
    '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="45"><LABEL X="10" Y="10">Proof of delivery</LABEL><LABEL X="150" Y="10">%ReceivedBy%</LABEL><LABEL X="150" Y="16">%DeliveredDate%</LABEL><LABEL X="10" Y="16">%DeliveredBy%</LABEL><LABEL X="10" Y="22">%RcvCondition%</LABEL><LABEL X="150" Y="22">%PageNo%/%NumPages%</LABEL><PICTURE X="10" Y="28" WIDTH="50" HEIGHT="15">SIGNATURE_%PODID%</PICTURE></HEADER><CONS_HEAD HEIGHT="7"><LABEL X="10" Y="1">%Consignment_Reference%</LABEL></CONS_HEAD><CONS_LINE HEIGHT="6"><LABEL X="20" Y="0">%Number% %Item%</LABEL></CONS_LINE><SPACE_1LINE HEIGHT="4"></SPACE_1LINE><FOOTER HEIGHT="15"></FOOTER></REPORT>',
    '', GETDATE())
GO
-- The package label (clsPackagePrint, 100 x 50 mm, a page a package): its pallet number, product and barcode (%BarcodeName%).
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('PackageLabel',
    '<REPORT WIDTH="100" HEIGHT="50"><BODY><LABEL X="5" Y="4">%PalletNo%</LABEL><LABEL X="5" Y="10">%ProductCode% %ProductDesc%</LABEL><PICTURE X="5" Y="17" WIDTH="90" HEIGHT="20">%BarcodeName%</PICTURE><LABEL X="5" Y="40">%BarCode%</LABEL></BODY></REPORT>',
    '<|START|=Package>SELECT P.[PalletNo], P.[Barcode] AS [BarCode], R.[Code] AS [ProductCode], R.[ShortDescription] AS [ProductDesc] FROM [WMS_Package] P LEFT JOIN [Product] R ON R.[ID] = P.[ProductID] WHERE P.[ID] IN (%PackageIDs%) ORDER BY P.[ID]<|END|>', GETDATE())
GO
-- The consignment labels (clsConsignmentLabel, 100 x 50 mm): a label a line of the consignment, with its number, receiver and reference
-- and the consignment's barcode; with CN_LABEL_BARCODE_ITEMS the code fills a label an item (the _Items and _Split_Items layouts).
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Consignment_Label',
    '<REPORT WIDTH="100" HEIGHT="50"><BODY HEIGHT="50" REPEAT="TRUE" REPEAT-ROW-HEIGHT="50"><DATA X="5" Y="4">Consignment_Number</DATA><DATA X="5" Y="10">ReceiverName</DATA><DATA X="5" Y="16">Consignment_Reference</DATA><DATA X="60" Y="16">LineReference</DATA><PICTURE X="5" Y="24" WIDTH="90" HEIGHT="20">BARCODE_CONNOTE_NO</PICTURE></BODY></REPORT>',
    '<|START|=Label>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], ISNULL(C.[CustomerReference], '''') AS [CustomerReference], C.[ReceiverName], L.[Reference] AS [LineReference] FROM [TMS_Consignment] C LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] WHERE C.[ID] = %CONNOTEID% ORDER BY L.[LineNumber]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Consignment_Label_Items',
    '<REPORT WIDTH="100" HEIGHT="50"><BODY><LABEL X="5" Y="4">%ConsignmentNo%</LABEL><LABEL X="5" Y="10">%Recv_Name%</LABEL><LABEL X="5" Y="16">%LineReference%</LABEL><LABEL X="60" Y="16">%ItemNo%</LABEL><PICTURE X="5" Y="24" WIDTH="90" HEIGHT="20">%Item_Barcode_Name%</PICTURE></BODY></REPORT>',
    '<|START|=Label>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], C.[Consignment_Date], C.[DeliveryDate], ISNULL(C.[Instructions], '''') AS [Instructions], ISNULL(C.[CustomerReference], '''') AS [CustomerReference], C.[ReceiverName] AS [Recv_Name], L.[Reference] AS [LineReference], L.[Weight] AS [Line_Weight] FROM [TMS_Consignment] C LEFT JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] WHERE C.[ID] = %CONNOTEID% ORDER BY L.[LineNumber]<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('Consignment_Label_Split_Items',
    '<REPORT WIDTH="100" HEIGHT="50"><BODY><LABEL X="5" Y="4">%ConsignmentNo%</LABEL><LABEL X="5" Y="10">%Recv_Name%</LABEL><LABEL X="5" Y="16">%LineReference%</LABEL><LABEL X="60" Y="16">%ItemNo%</LABEL><PICTURE X="5" Y="24" WIDTH="90" HEIGHT="20">%Item_Barcode_Name%</PICTURE></BODY></REPORT>',
    '<|START|=Label>SELECT ISNULL(C.[Consignment_Number], '''') AS [Consignment_Number], ISNULL(C.[Consignment_Reference], '''') AS [Consignment_Reference], C.[Consignment_Date], C.[DeliveryDate], ISNULL(C.[Instructions], '''') AS [Instructions], ISNULL(C.[CustomerReference], '''') AS [CustomerReference], C.[ReceiverName] AS [Recv_Name], L.[Reference] AS [LineReference], L.[Weight] AS [Line_Weight], I.[Barcode], '''' AS [ItemNo] FROM [TMS_Consignment] C INNER JOIN [TMS_ConsignmentLine] L ON L.[ConsignmentID] = C.[ID] INNER JOIN [TMS_CNItemLine] I ON I.[ConsignmentLineID] = L.[ID] WHERE C.[ID] = %CONNOTEID% ORDER BY L.[LineNumber], I.[ItemNo]<|END|>', GETDATE())
GO


-- ---- Print layouts: warehouse and manufacturing printouts ----
-- Each printout's sections (Param list <printout>_PRINT_FORMAT: Code the section the code asks for, TextField4 its
-- layout fragment, NumField1 its height in mm, NumField2 the page height where the code reads it). The sections of
-- one page join into one REPORT: the header opens it, the footer closes it, and each element's Y is mm from the
-- page's top (a line's Y is the %LineY1% the code fills in). Each fragment keeps within TextField4's 255 characters,
-- so a section carries the document's own fields rather than every field the code can fill in. The warehouse
-- invoice (clsWMS_InvoicePrint): its summary page and its document pages.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
    ('WMS_INVOICE_PRINT_FORMAT', 'SummaryHeader', 'SummaryHeader', '<REPORT><HEADER><LABEL X="150" Y="10">%InvNo%</LABEL><LABEL X="10" Y="10">%DocumentType% %Reprint% %InvoiceLabel% %InvDate%</LABEL><LABEL X="10" Y="16">%CompName% %CompABN%</LABEL><LABEL X="10" Y="26">%CustName% %CustAddressDetails%</LABEL></HEADER>', 50, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'SummaryLineDetail', 'SummaryLineDetail', '<BODY><LABEL X="10" Y="%LineY1%">%RefDate% %Reference% %Details% %UOM%</LABEL><LABEL X="120" Y="%LineY1%">%Quantity% x %UnitPrice%</LABEL><LABEL X="170" Y="%LineY1%">%ExtPrice%</LABEL></BODY>', 6, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'AdjustmentSummaryMessage', 'AdjustmentSummaryMessage', '<BODY><LABEL X="10" Y="%LineY1%">Adjusts %InvoiceNo%</LABEL></BODY>', 6, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'SummaryFooter', 'SummaryFooter', '<FOOTER><LABEL X="10" Y="262">%InvoiceLabel% %InvNo% %InvMessage%</LABEL><LABEL X="120" Y="262">%SubTotal% + GST %GST% = %Total%</LABEL><LABEL X="10" Y="274">%CompBankName% %CompAccountName% %CompBSB% %CompBankAccount%</LABEL></FOOTER></REPORT>', 40, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'AdjustmentSummaryFooter', 'AdjustmentSummaryFooter', '<FOOTER><LABEL X="10" Y="262">%InvoiceLabel% %InvNo% %InvMessage%</LABEL><LABEL X="120" Y="262">%SubTotal% + GST %GST% = %Total%</LABEL><LABEL X="10" Y="274">%CompBankName% %CompAccountName% %CompBSB% %CompBankAccount%</LABEL></FOOTER></REPORT>', 40, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'DocumentHeader', 'DocumentHeader', '<REPORT><HEADER><LABEL X="150" Y="9">%InvoiceNo%</LABEL><LABEL X="10" Y="9">%DocumentType% %Reprint% %InvoiceDate%</LABEL><LABEL X="10" Y="16">%CompName% %CompanyABN%</LABEL><LABEL X="10" Y="26">%CustNo% %CustName% %TermsDesc%</LABEL></HEADER>', 50, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'InvoiceLine', 'InvoiceLine', '<BODY><LABEL X="10" Y="%LineY1%">%DocumentDate% %DocumentNo% %CustomerRef%</LABEL><LABEL X="90" Y="%LineY1%">%ShipTo% %Suburb% %ChargeZone% %ExtraChargeNotes%</LABEL></BODY>', 6, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'SubLine', 'SubLine', '<BODY><LABEL X="15" Y="%LineY1%">%Reference% %Description% %ProductGroup% %Qty% %ProductUOM%</LABEL><LABEL X="100" Y="%LineY1%">%ServiceDesc% %ChargeQuantity% %ChargeUOM% %ChargeRate%</LABEL><LABEL X="175" Y="%LineY1%">%Amount%</LABEL></BODY>', 5, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'LineFooter', 'LineFooter', '<BODY><LABEL X="100" Y="%LineY2%">%TotalAmount% + GST %TotalGST% = %TotalIncGST%</LABEL></BODY>', 7, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'StorageProductHeader', 'StorageProductHeader', '<BODY><LABEL X="20" Y="%LineY@0%">Storage</LABEL></BODY>', 5, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'StorageSummaryLine', 'StorageSummaryLine', '<BODY><LABEL X="20" Y="%LineY1%">%BinCode% %BinClassCode% %ProdGrpCode% %SOHQuantity% %Pallets% %ChargePallets% %TotalCubic%</LABEL><LABEL X="150" Y="%LineY1%">%ChargeRate% %ChargeTotal%</LABEL></BODY>', 5, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'StorageProductLine', 'StorageProductLine', '<BODY><LABEL X="25" Y="%LineY1%">%ProductCode% %ShortDescription% %SOHQty% %CalcPallets% %DespatchSOHQty% %DespatchPallets%</LABEL></BODY>', 5, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'GrandTotal', 'GrandTotal', '<BODY><LABEL X="60" Y="%LineY3%">%TotalStorageTitle% %TotalStorage% %TotalHandlingTitle% %TotalHandling% %TotalTransportTitle% %TotalTransport%</LABEL><LABEL X="100" Y="%LineY5%">%NettAmount% + GST %TotalGST% = %TotalAmount%</LABEL></BODY>', 20, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'GrandTotalAdjust', 'GrandTotalAdjust', '<BODY><LABEL X="60" Y="%LineY3%">%TotalStorageTitle% %TotalStorage% %TotalHandlingTitle% %TotalHandling% %TotalTransportTitle% %TotalTransport%</LABEL><LABEL X="10" Y="%LineY5%">%InvoiceNo% %NettAmount% + GST %TotalGST% = %TotalAmount%</LABEL></BODY>', 20, 0, GETDATE()),
    ('WMS_INVOICE_PRINT_FORMAT', 'DocumentFooter', 'DocumentFooter', '<FOOTER><LABEL X="10" Y="268">%InvNo% %InvMessage%</LABEL><LABEL X="10" Y="274">%CompBankName% %CompBSB% %CompBankAccount% %CompanyFax%</LABEL></FOOTER></REPORT>', 30, 0, GETDATE())
GO
-- The stock order (clsStockOrderPrint): entered, received and return-authority headers, product lines with their
-- batch, grade, bin and put-away plan rows.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
    ('STOCK_ORDER_PRINT_FORMAT', 'DocumentHeader', 'DocumentHeader', '<REPORT><HEADER><LABEL X="150" Y="9">%OrderNo%</LABEL><LABEL X="10" Y="9">%Title% %Reprint% %OrderDate% %ETADate%</LABEL><LABEL X="10" Y="16">%Reference% %CustReference% %ReceiverName%</LABEL><LABEL X="10" Y="24">%PrincipalDetails%</LABEL></HEADER>', 45, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'DocumentHeaderReceived', 'DocumentHeaderReceived', '<REPORT><HEADER><LABEL X="150" Y="9">%OrderNo%</LABEL><LABEL X="10" Y="9">%Title% %Reprint% %ReceiptDate%</LABEL><LABEL X="10" Y="16">%Reference% %CustReference% %ReceiverName%</LABEL><LABEL X="10" Y="24">%PrincipalDetails%</LABEL></HEADER>', 45, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'DocumentHeaderRA', 'DocumentHeaderRA', '<REPORT><HEADER><LABEL X="150" Y="9">%OrderNo%</LABEL><LABEL X="10" Y="9">%Title% %Reprint% %OrderDate%</LABEL><LABEL X="10" Y="16">%Reference% %CustReference% %ReceiverName%</LABEL><LABEL X="10" Y="24">%PrincipalDetails% %PickupDetails%</LABEL></HEADER>', 45, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'LineDetail', 'LineDetail', '<BODY><LABEL X="10" Y="%LineY1%">%LineNo% %Product% %Description%</LABEL><LABEL X="140" Y="%LineY1%">%QtyOrd% %UOM%</LABEL></BODY>', 6, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'LineDetailReceived', 'LineDetailReceived', '<BODY><LABEL X="10" Y="%LineY1%">%LineNo% %Product% %Description%</LABEL><LABEL X="120" Y="%LineY1%">%QtyOrd% %QtyRec% %UOM% %Cubic%</LABEL></BODY>', 6, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'BatchDetail', 'BatchDetail', '<BODY><LABEL X="20" Y="%LineY1%">%Batch% %UseBy% %Grade%</LABEL><LABEL X="140" Y="%LineY1%">%BatchQty%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'GradeDetail', 'GradeDetail', '<BODY><LABEL X="20" Y="%LineY1%">%Grade%</LABEL><LABEL X="140" Y="%LineY1%">%BatchQty%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'BinDetail', 'BinDetail', '<BODY><LABEL X="20" Y="%LineY1%">%BinCode% %Grade%</LABEL><LABEL X="140" Y="%LineY1%">%BatchQty%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'BinDetailTraceable', 'BinDetailTraceable', '<BODY><LABEL X="20" Y="%LineY1%">%BinCode% %Batch% %UseBy% %Grade%</LABEL><LABEL X="140" Y="%LineY1%">%BatchQty%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'PrePlanLine', 'PrePlanLine', '<BODY><LABEL Y="%LineYPlus0%" X="20">%BinCode% %Grade% %Quantity%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_ORDER_PRINT_FORMAT', 'DocumentFooter', 'DocumentFooter', '<FOOTER><LABEL X="10" Y="285">%UserName% %PrintedOn%</LABEL><LABEL X="180" Y="285">%PageNo%</LABEL></FOOTER></REPORT>', 15, 0, GETDATE())
GO
-- The stock movement (clsStockMovementPrint): the movement or transfer, and the pick slips of either; NumField2 of a
-- header is the page height. A transfer's copy label (%CopyType%) is filled in only from a site's own list of copies
-- (STOCK_MOVEMENT_TRANSFER_COPIES), so the plain headers leave it out.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [LastUpdated]) VALUES
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'DocumentHeader-Transfer', 'DocumentHeader-Transfer', '<REPORT><HEADER><LABEL X="150" Y="9">%MovementNo%</LABEL><LABEL X="10" Y="9">%DocumentTitle% %Reprint% %DocumentNo% %MovementDate% %Reference%</LABEL><LABEL X="10" Y="16">%FromWHCode% %FromWHDesc% %ToWHCode% %ToWHDesc%</LABEL></HEADER>', 40, 297, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'LineDetail-Transfer', 'LineDetail-Transfer', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode% %ProductDesc%</LABEL><LABEL X="110" Y="%LineY1%">%TfrQty% %UOMCode% %SOHQty% %SerialBatch% %FromBinCode% %ToBinCode%</LABEL></BODY>', 6, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'BatchBinDetail-Transfer', 'BatchBinDetail-Transfer', '<BODY><LABEL X="20" Y="%LineY1%">%SerialBatch% %UseByDate% %GradeCode% %FromBinCode% %ToBinCode%</LABEL><LABEL X="140" Y="%LineY1%">%BatchTfrQty%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'DocumentFooter-Transfer', 'DocumentFooter-Transfer', '<FOOTER><LABEL X="10" Y="285">%UserName% %PrintDate%</LABEL><LABEL X="180" Y="285">%PageNo%</LABEL></FOOTER></REPORT>', 15, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'DocumentHeader-PickTransfer', 'DocumentHeader-PickTransfer', '<REPORT><HEADER><LABEL X="150" Y="9">%MovementNo%</LABEL><LABEL X="10" Y="9">%DocumentTitle% %Reprint% %DocumentNo% %MovementDate% %Reference%</LABEL><LABEL X="10" Y="16">%FromWHCode% %FromWHDesc% %ToWHCode% %ToWHDesc%</LABEL></HEADER>', 40, 297, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'LineDetail-PickTransfer', 'LineDetail-PickTransfer', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode% %ProductDesc%</LABEL><LABEL X="110" Y="%LineY1%">%TfrQty% %UOMCode% %SOHQty% %SerialBatch% %FromBinCode% %ToBinCode%</LABEL></BODY>', 6, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'BatchBinDetail-PickTransfer', 'BatchBinDetail-PickTransfer', '<BODY><LABEL X="20" Y="%LineY1%">%SerialBatch% %UseByDate% %GradeCode% %FromBinCode% %ToBinCode%</LABEL><LABEL X="140" Y="%LineY1%">%BatchTfrQty%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'DocumentFooter-PickTransfer', 'DocumentFooter-PickTransfer', '<FOOTER><LABEL X="10" Y="285">%UserName% %PrintDate%</LABEL><LABEL X="180" Y="285">%PageNo%</LABEL></FOOTER></REPORT>', 15, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'DocumentHeader-PickMovement', 'DocumentHeader-PickMovement', '<REPORT><HEADER><LABEL X="150" Y="9">%MovementNo%</LABEL><LABEL X="10" Y="9">%DocumentTitle% %Reprint% %DocumentNo% %MovementDate% %Reference%</LABEL><LABEL X="10" Y="16">%FromWHCode% %FromWHDesc% %ToWHCode% %ToWHDesc%</LABEL></HEADER>', 40, 297, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'LineDetail-PickMovement', 'LineDetail-PickMovement', '<BODY><LABEL X="10" Y="%LineY1%">%ProductCode% %ProductDesc%</LABEL><LABEL X="110" Y="%LineY1%">%TfrQty% %UOMCode% %SOHQty% %SerialBatch% %FromBinCode% %ToBinCode%</LABEL></BODY>', 6, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'BatchBinDetail-PickMovement', 'BatchBinDetail-PickMovement', '<BODY><LABEL X="20" Y="%LineY1%">%SerialBatch% %UseByDate% %GradeCode% %FromBinCode% %ToBinCode%</LABEL><LABEL X="140" Y="%LineY1%">%BatchTfrQty%</LABEL></BODY>', 5, 0, GETDATE()),
    ('STOCK_MOVEMENT_PRINT_FORMAT', 'DocumentFooter-PickMovement', 'DocumentFooter-PickMovement', '<FOOTER><LABEL X="10" Y="285">%UserName% %PrintDate%</LABEL><LABEL X="180" Y="285">%PageNo%</LABEL></FOOTER></REPORT>', 15, 0, GETDATE())
GO
-- Named print layouts ([PrintingFormat]): the batch card's labels and sheets (clsBatchCardLabelPrint: one page a
-- completion of %BatchCardID%, or rows made from the card), and the receipt labels of a stock order or purchase
-- order (clsStockOrderReceiptLabels, clsPOReceiptLabels: the caller fills the fields, no data statement).
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES
    ('BatchCardLabels', '<REPORT WIDTH="100" HEIGHT="50"><HEADER><LABEL X="5" Y="4">%BatchNumber%</LABEL><LABEL X="5" Y="10">%ProductCode% %ProductDesc%</LABEL><LABEL X="5" Y="16">%SerialBatch% %ActualQty% %UOMCode%</LABEL><LABEL X="5" Y="22" FONT-SIZE="8">%UseByDate% %MfgDate% %Allergens%</LABEL><PICTURE X="5" Y="28" WIDTH="60" HEIGHT="14">BARCODE</PICTURE><LABEL X="75" Y="44" FONT-SIZE="8">%PageNum% / %NumPages%</LABEL></HEADER></REPORT>',
     '<|START|=Table>SELECT P.[Code] AS ProductCode, P.[LongDescription] AS ProductDesc, P.[Code] AS Barcode, BC.[BatchNumber], U.[Code] AS UOMCode, FML_BatchCardCompletion.[SerialBatch], FML_BatchCardCompletion.[UseByDate], FML_BatchCardCompletion.[MfgDate], FML_BatchCardCompletion.[ActualQty], P.[TraceabilityID], dbo.GetProductComponentAllergens(P.[ID]) AS Allergens FROM [FML_BatchCardCompletion] INNER JOIN [FML_BatchCard] BC ON BC.[ID] = FML_BatchCardCompletion.[BatchCardID] INNER JOIN [Product] P ON P.[ID] = FML_BatchCardCompletion.[ProductID] LEFT JOIN [Param] U ON U.[ID] = FML_BatchCardCompletion.[UOMID] WHERE FML_BatchCardCompletion.[BatchCardID] = %BatchCardID% %WhereCondition%<|END|>', GETDATE()),
    ('BatchCardSheets', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="16">%BatchNumber%</LABEL><LABEL X="10" Y="20" FONT-SIZE="14">%ProductCode% %ProductDesc%</LABEL><LABEL X="10" Y="30">%SerialBatch% %ActualQty% %UOMCode%</LABEL><LABEL X="10" Y="36">%UseByDate% %MfgDate%</LABEL><LABEL X="10" Y="42">%Allergens%</LABEL><PICTURE X="10" Y="50" WIDTH="80" HEIGHT="20">BARCODE</PICTURE><LABEL X="170" Y="285">%PageNum% / %NumPages%</LABEL></HEADER></REPORT>',
     '<|START|=Table>SELECT P.[Code] AS ProductCode, P.[LongDescription] AS ProductDesc, P.[Code] AS Barcode, BC.[BatchNumber], U.[Code] AS UOMCode, FML_BatchCardCompletion.[SerialBatch], FML_BatchCardCompletion.[UseByDate], FML_BatchCardCompletion.[MfgDate], FML_BatchCardCompletion.[ActualQty], P.[TraceabilityID], dbo.GetProductComponentAllergens(P.[ID]) AS Allergens FROM [FML_BatchCardCompletion] INNER JOIN [FML_BatchCard] BC ON BC.[ID] = FML_BatchCardCompletion.[BatchCardID] INNER JOIN [Product] P ON P.[ID] = FML_BatchCardCompletion.[ProductID] LEFT JOIN [Param] U ON U.[ID] = FML_BatchCardCompletion.[UOMID] WHERE FML_BatchCardCompletion.[BatchCardID] = %BatchCardID% %WhereCondition%<|END|>', GETDATE()),
    ('prod_receiptlabels', '<REPORT WIDTH="100" HEIGHT="50"><HEADER><LABEL X="5" Y="4">P/Ord:</LABEL><LABEL X="22" Y="4">%PurchaseOrderNo%</LABEL><LABEL X="60" Y="4">%LineNo% %ReceiptDate%</LABEL><LABEL X="5" Y="10">%ProductCode%</LABEL><LABEL X="35" Y="10">%ProductDesc%</LABEL><LABEL X="5" Y="16">%Batch%</LABEL><LABEL X="5" Y="22" FONT-SIZE="7">%UseByDate% %MfgDate%</LABEL><LABEL X="5" Y="27" FONT-SIZE="7">%SupplierName% %Allergens%</LABEL><PICTURE X="5" Y="32" WIDTH="44" HEIGHT="14">BARCODE%LineNo%_%ProductCode%</PICTURE><PICTURE X="52" Y="32" WIDTH="44" HEIGHT="14">BATCH_BARCODE_%BatchID%</PICTURE></HEADER></REPORT>', '', GETDATE()),
    ('prod_receiptlabels_alt', '<REPORT WIDTH="100" HEIGHT="50"><HEADER><LABEL X="5" Y="4">P/Ord:</LABEL><LABEL X="22" Y="4">%PurchaseOrderNo%</LABEL><LABEL X="60" Y="4">%LineNo% %ReceiptDate%</LABEL><LABEL X="5" Y="10">%ProductCode%</LABEL><LABEL X="35" Y="10">%ProductDesc%</LABEL><LABEL X="5" Y="16">%Batch%</LABEL><LABEL X="5" Y="22" FONT-SIZE="7">%UseByDate% %MfgDate%</LABEL><LABEL X="5" Y="27" FONT-SIZE="7">%SupplierName% %Allergens%</LABEL><PICTURE X="5" Y="32" WIDTH="44" HEIGHT="14">BARCODE%LineNo%_%ProductCode%</PICTURE><PICTURE X="52" Y="32" WIDTH="44" HEIGHT="14">BATCH_BARCODE_%BatchID%</PICTURE></HEADER></REPORT>', '', GETDATE())
GO

-- ---- Production report: stored statements and layout (prodreport) ----
-- The production report (clsProductionPrint): a batch card's completions in one shift of one work centre, a row each
-- (as clsTimeCard groups them), dated by dbo.GetCompletionShiftDetails and valued from what the suite stores:
-- quantity in the card product's stock unit (dbo.ConvertToProductUOM); selling and freight value at the net price
-- (LineExtension) and allocated freight (OnCostFreight) per stock unit of the sales order line its master batch was
-- made for, whose customer's group is CustomGroupID; material and packaging value at the product's cost on the
-- reporting date (its latest ProductCost row); standard labour hours at the procedure's NumberOfPersons per
-- UnitsPerHour (clsProduct.UpdateProcedureLabourRates) valued at the work centre's DirectHour; actual labour hours and
-- pay from the card's time cards of that shift and work centre, at the employee type's rate (NumField1), time and a
-- half 1.5, double 2 (clsTimeCard.SetTotalLabourCost).
CREATE VIEW [ProductionReportLines] AS
SELECT G.[BatchCardID], G.[WorkCentreID], G.[ShiftID], S.[Code] AS [ShiftCode], G.[ShiftStart], G.[ReportingDate],
       P.[Code] AS [ProductCode], P.[LongDescription] AS [ProductDesc], U.[Code] AS [UOMCode], G.[Quantity], ISNULL(D.[CustomGroupID], 0) AS [CustomGroupID],
       ISNULL(G.[Quantity] * SOL.[LineExtension] / NULLIF(SOL.[SOHQtyOrdered], 0), 0) AS [TotalSalesOrderValue],
       G.[Quantity] * ISNULL((SELECT TOP 1 PC.[MaterialCost] FROM [ProductCost] PC WHERE PC.[ProductID] = BC.[ProductID] AND PC.[EffectiveDate] <= G.[ReportingDate] ORDER BY PC.[EffectiveDate] DESC, PC.[ID] DESC), 0) AS [TotalMaterialValue],
       G.[Quantity] * ISNULL((SELECT TOP 1 PC.[PackagingCost] FROM [ProductCost] PC WHERE PC.[ProductID] = BC.[ProductID] AND PC.[EffectiveDate] <= G.[ReportingDate] ORDER BY PC.[EffectiveDate] DESC, PC.[ID] DESC), 0) AS [TotalPackagingValue],
       ISNULL(G.[Quantity] * SOL.[OnCostFreight] / NULLIF(SOL.[SOHQtyOrdered], 0), 0) AS [TotalFreightValue],
       G.[Quantity] * ISNULL(H.[HoursPerUnit], 0) AS [TotalStdLabourHours],
       G.[Quantity] * ISNULL(H.[HoursPerUnit], 0) * ISNULL(WC.[DirectHour], 0) AS [TotalStdLabourValue],
       ISNULL(T.[PayHours], 0) AS [TotalActualLabourHours], ISNULL(T.[PayValue], 0) AS [TotalActualLabourValue]
FROM (SELECT BCC.[BatchCardID], BCC.[WorkCentreID], BCC.[ShiftID], R.[ShiftStartDateTime] AS [ShiftStart], R.[ShiftReportingDate] AS [ReportingDate],
             SUM(dbo.ConvertToProductUOM(BCC.[ProductID], BCC.[UOMID], BCC.[ActualQty])) AS [Quantity]
      FROM [FML_BatchCardCompletion] BCC
      CROSS APPLY dbo.GetCompletionShiftDetails(BCC.[CompletionDate], BCC.[ShiftID]) R
      GROUP BY BCC.[BatchCardID], BCC.[WorkCentreID], BCC.[ShiftID], R.[ShiftStartDateTime], R.[ShiftReportingDate]) G
INNER JOIN [FML_BatchCard] BC ON BC.[ID] = G.[BatchCardID]
LEFT JOIN [Product] P ON P.[ID] = BC.[ProductID]
LEFT JOIN [Param] U ON U.[ID] = P.[SOH_UOMID]
LEFT JOIN [Shift] S ON S.[ID] = G.[ShiftID]
LEFT JOIN [MFG_WorkCentre] WC ON WC.[ID] = G.[WorkCentreID]
LEFT JOIN [FML_MasterBatch] MB ON MB.[ID] = BC.[MasterBatchID]
LEFT JOIN [SalesOrderLine] SOL ON SOL.[ID] = MB.[SalesOrderLineID]
LEFT JOIN [SalesOrder] SO ON SO.[ID] = SOL.[SalesOrderID]
LEFT JOIN [Debtor] D ON D.[ID] = SO.[CustomerID]
LEFT JOIN (SELECT [ProcedureID], [ProductID], MIN([NumberOfPersons] / [UnitsPerHour]) AS [HoursPerUnit]
           FROM [FML_ProcedureFinProduct] WHERE [UnitsPerHour] > 0 GROUP BY [ProcedureID], [ProductID]) H
       ON H.[ProcedureID] = BC.[ProcedureID] AND H.[ProductID] = BC.[ProductID]
LEFT JOIN (SELECT TC.[BatchCardID], TC.[WorkCentreID], TC.[ShiftID], TC.[TimeCardDate],
                  SUM(TC.[NormalHours] + TC.[TimeHalfHours] + TC.[DoubleHours]) AS [PayHours],
                  SUM((TC.[NormalHours] + TC.[TimeHalfHours] * 1.5 + TC.[DoubleHours] * 2) * ISNULL(ET.[NumField1], 0)) AS [PayValue]
           FROM [MFG_TimeCard] TC
           LEFT JOIN [Employee] E ON E.[ID] = TC.[EmployeeID]
           LEFT JOIN [Param] ET ON ET.[ID] = E.[EmployeeTypeID]
           GROUP BY TC.[BatchCardID], TC.[WorkCentreID], TC.[ShiftID], TC.[TimeCardDate]) T
       ON T.[BatchCardID] = G.[BatchCardID] AND T.[WorkCentreID] = G.[WorkCentreID] AND T.[ShiftID] = G.[ShiftID] AND DATEDIFF(day, T.[TimeCardDate], G.[ShiftStart]) = 0
GO
-- The report's two statements, their rows reported on from %StartDate% to %EndDate%. The detail: a row a card and shift,
-- each value split into the chosen customer group's (%CustGroupID%, -1 for none) and the other customers'. The daily:
-- a row a shift and reporting date, with the pay hours and pay of the shift's non-specific labour (the time cards of no
-- batch card that clsTimeCard writes for a work centre whose type is flagged NonSpecificLabour). Nothing in the suite
-- computes a contribution or a labour efficiency: TotalContribution, CustGroupContribution, OtherGroupContribution and
-- LabourEfficiency are 0. Each names its dates in its outer SELECT, as DATETIME, as the class reads them.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('prnProductionDailyDetailReport',
'SELECT CAST([ReportingDate] AS DATETIME) AS [ShiftReportingDate], *, [TotalSalesOrderValue] * [InGroup] AS [CustGroupSellingValue], [TotalSalesOrderValue] * (1 - [InGroup]) AS [OtherGroupSellingValue],
       [TotalMaterialValue] * [InGroup] AS [CustGroupMaterialValue], [TotalMaterialValue] * (1 - [InGroup]) AS [OtherGroupMaterialValue],
       [TotalPackagingValue] * [InGroup] AS [CustGroupPackagingValue], [TotalPackagingValue] * (1 - [InGroup]) AS [OtherGroupPackagingValue],
       [TotalFreightValue] * [InGroup] AS [CustGroupFreightValue], [TotalFreightValue] * (1 - [InGroup]) AS [OtherGroupFreightValue],
       [TotalStdLabourHours] * [InGroup] AS [CustGroupStdLabourHours], [TotalStdLabourHours] * (1 - [InGroup]) AS [OtherGroupStdLabourHours],
       [TotalActualLabourHours] * [InGroup] AS [CustGroupActualLabourHours], [TotalActualLabourHours] * (1 - [InGroup]) AS [OtherGroupActualLabourHours],
       [TotalStdLabourValue] * [InGroup] AS [CustGroupStdLabourValue], [TotalStdLabourValue] * (1 - [InGroup]) AS [OtherGroupStdLabourValue],
       [TotalActualLabourValue] * [InGroup] AS [CustGroupActualLabourValue], [TotalActualLabourValue] * (1 - [InGroup]) AS [OtherGroupActualLabourValue]
FROM (SELECT L.*, CASE WHEN L.[CustomGroupID] = %CustGroupID% THEN 1 ELSE 0 END AS [InGroup],
             0 AS [TotalContribution], 0 AS [CustGroupContribution], 0 AS [OtherGroupContribution], 0 AS [LabourEfficiency]
      FROM [ProductionReportLines] L
      WHERE L.[ReportingDate] BETWEEN %StartDate% AND %EndDate%) AS [R] %ExtraWhere%',
'[ShiftReportingDate], [ShiftCode], [ProductCode]', 'Production report: a row a batch card and shift')
GO
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('prnProductionDailyReport',
'SELECT CAST([ReportingDate] AS DATETIME) AS [ShiftReportingDate], CAST([ShiftStart] AS DATETIME) AS [ShiftStartDateTime], * FROM (
SELECT L.[ReportingDate], L.[ShiftStart], L.[ShiftID], L.[ShiftCode],
       SUM(L.[TotalSalesOrderValue]) AS [TotalSalesOrderValue], SUM(L.[TotalMaterialValue]) AS [TotalMaterialValue],
       SUM(L.[TotalPackagingValue]) AS [TotalPackagingValue], SUM(L.[TotalFreightValue]) AS [TotalFreightValue],
       SUM(L.[TotalStdLabourHours]) AS [TotalStdLabourHours], SUM(L.[TotalActualLabourHours]) AS [TotalActualLabourHours],
       SUM(L.[TotalStdLabourValue]) AS [TotalStdLabourValue], SUM(L.[TotalActualLabourValue]) AS [TotalActualLabourValue],
       0 AS [TotalContribution], 0 AS [CustGroupContribution], 0 AS [OtherGroupContribution],
       ISNULL(MAX(N.[PayHours]), 0) AS [NSLTotalPayHours], ISNULL(MAX(N.[PayValue]), 0) AS [NSLActualLabourCost]
FROM [ProductionReportLines] L
LEFT JOIN (SELECT TC.[ShiftID], TC.[TimeCardDate],
                  SUM(TC.[NormalHours] + TC.[TimeHalfHours] + TC.[DoubleHours]) AS [PayHours],
                  SUM((TC.[NormalHours] + TC.[TimeHalfHours] * 1.5 + TC.[DoubleHours] * 2) * ISNULL(ET.[NumField1], 0)) AS [PayValue]
           FROM [MFG_TimeCard] TC
           INNER JOIN [MFG_WorkCentre] WC ON WC.[ID] = TC.[WorkCentreID]
           INNER JOIN [Param] WT ON WT.[ID] = WC.[TypeID] AND WT.[Param] = ''WORK_CENTRE_TYPE''
           INNER JOIN [Param] NSL ON NSL.[ID] = WT.[NumField1] AND NSL.[Param] = ''YESNO'' AND NSL.[NumField1] = 1
           LEFT JOIN [Employee] E ON E.[ID] = TC.[EmployeeID]
           LEFT JOIN [Param] ET ON ET.[ID] = E.[EmployeeTypeID]
           WHERE TC.[BatchCardID] = 0
           GROUP BY TC.[ShiftID], TC.[TimeCardDate]) N
       ON N.[ShiftID] = L.[ShiftID] AND DATEDIFF(day, N.[TimeCardDate], L.[ShiftStart]) = 0
WHERE L.[ReportingDate] BETWEEN %StartDate% AND %EndDate%
GROUP BY L.[ReportingDate], L.[ShiftStart], L.[ShiftID], L.[ShiftCode]) AS [R] %ExtraWhere%',
'[ShiftStartDateTime]', 'Production report: a row a shift')
GO
-- Its layout (PRODUCTION_PRINT_FORMAT, as the lists above; pages 210 mm high, as the code measures them): the detail
-- pages, then the daily pages, each with the period reported on at the top right.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES
    ('PRODUCTION_PRINT_FORMAT', 'DailyDetailHeader', 'DailyDetailHeader', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Production</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%DateRangeDesc%</LABEL><LABEL X="10" Y="18">%CompanyName% %PrintWhen% %PrintedBy%</LABEL><LABEL X="10" Y="25" FONT-SIZE="8">Date Shift Product</LABEL><LABEL X="95" Y="25" FONT-SIZE="8">Quantity</LABEL><LABEL X="125" Y="25" FONT-SIZE="8">Selling Material Packaging Freight</LABEL><LABEL X="195" Y="25" FONT-SIZE="8">Labour hours and value: standard, actual</LABEL><LABEL X="260" Y="25" FONT-SIZE="8">Contribution</LABEL></HEADER>', 30, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyDetailLine', 'DailyDetailLine', '<BODY><LABEL X="10" Y="%LineY1%" FONT-SIZE="8">%Date% %Shift% %ProductCode% %ProductDesc%</LABEL><LABEL X="95" Y="%LineY1%" FONT-SIZE="8">%Qty% %UOM%</LABEL><LABEL X="125" Y="%LineY1%" FONT-SIZE="8">%SellingValue% %RawMaterialValue% %PackingValue% %Freight%</LABEL><LABEL X="195" Y="%LineY1%" FONT-SIZE="8">%StdLabourHours% %ActualLabourHours% %StdLabourValue% %ActualLabourValue%</LABEL><LABEL X="260" Y="%LineY1%" FONT-SIZE="8">%ProductContribution% %LabourEfficiency%</LABEL></BODY>', 5, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyDetailReportTotal', 'DailyDetailReportTotal', '<BODY><LABEL X="10" Y="%LineY2%" FONT-SIZE="8">Total</LABEL><LABEL X="125" Y="%LineY2%" FONT-SIZE="8">%SellingValue% %RawMaterialValue% %PackingValue% %Freight%</LABEL><LABEL X="195" Y="%LineY2%" FONT-SIZE="8">%StdLabourHours% %ActualLabourHours% %StdLabourValue% %ActualLabourValue%</LABEL><LABEL X="260" Y="%LineY2%" FONT-SIZE="8">%ProductContribution%</LABEL></BODY>', 10, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyDetailReportTotalWithFocus', 'DailyDetailReportTotalWithFocus', '<BODY><LABEL X="10" Y="%LineY2%" FONT-SIZE="8">Total</LABEL><LABEL X="125" Y="%LineY2%" FONT-SIZE="8">%SellingValue% %RawMaterialValue% %PackingValue% %Freight%</LABEL><LABEL X="195" Y="%LineY2%" FONT-SIZE="8">%StdLabourHours% %ActualLabourHours% %StdLabourValue% %ActualLabourValue%</LABEL><LABEL X="260" Y="%LineY2%" FONT-SIZE="8">%ProductContribution%</LABEL><LABEL X="10" Y="%LineY7%" FONT-SIZE="8">Customer group</LABEL><LABEL X="125" Y="%LineY7%" FONT-SIZE="8">%CustGroupSellingValue% %CustGroupRawMaterialValue% %CustGroupPackingValue% %CustGroupFreight%</LABEL><LABEL X="195" Y="%LineY7%" FONT-SIZE="8">%CustGroupStdLabourHours% %CustGroupActualLabourHours% %CustGroupStdLabourValue% %CustGroupActualLabourValue%</LABEL><LABEL X="260" Y="%LineY7%" FONT-SIZE="8">%CustGroupProductContribution%</LABEL><LABEL X="10" Y="%LineY12%" FONT-SIZE="8">Other customers</LABEL><LABEL X="125" Y="%LineY12%" FONT-SIZE="8">%OtherGroupSellingValue% %OtherGroupRawMaterialValue% %OtherGroupPackingValue% %OtherGroupFreight%</LABEL><LABEL X="195" Y="%LineY12%" FONT-SIZE="8">%OtherGroupStdLabourHours% %OtherGroupActualLabourHours% %OtherGroupStdLabourValue% %OtherGroupActualLabourValue%</LABEL><LABEL X="260" Y="%LineY12%" FONT-SIZE="8">%OtherGroupProductContribution%</LABEL></BODY>', 20, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyDetailFinalFooter', 'DailyDetailFinalFooter', '<FOOTER><LABEL X="10" Y="200" FONT-SIZE="8">%CustomerGroup%</LABEL><LABEL X="260" Y="200" FONT-SIZE="8">%PageNo% / %NumPages%</LABEL></FOOTER></REPORT>', 10, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyDetailFooter', 'DailyDetailFooter', '<FOOTER><LABEL X="260" Y="200" FONT-SIZE="8">%PageNo% / %NumPages%</LABEL></FOOTER></REPORT>', 10, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyHeader', 'DailyHeader', '<REPORT WIDTH="297" HEIGHT="210"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Daily production</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%DateRangeDesc%</LABEL><LABEL X="10" Y="18">%CompanyName% %PrintWhen% %PrintedBy%</LABEL><LABEL X="10" Y="25" FONT-SIZE="8">Date Shift</LABEL><LABEL X="50" Y="25" FONT-SIZE="8">Selling Material Packaging Freight</LABEL><LABEL X="125" Y="25" FONT-SIZE="8">Labour hours and value: standard, actual</LABEL><LABEL X="185" Y="25" FONT-SIZE="8">Contribution: group, other, total</LABEL><LABEL X="245" Y="25" FONT-SIZE="8">Overhead Profit</LABEL></HEADER>', 30, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyLine', 'DailyLine', '<BODY><LABEL X="10" Y="%LineY1%" FONT-SIZE="8">%Date% %Shift%</LABEL><LABEL X="50" Y="%LineY1%" FONT-SIZE="8">%SellingValue% %RawMaterialValue% %PackingValue% %Freight%</LABEL><LABEL X="125" Y="%LineY1%" FONT-SIZE="8">%StdLabourHours% %ActualLabourHours% %StdLabourValue% %ActualLabourValue%</LABEL><LABEL X="185" Y="%LineY1%" FONT-SIZE="8">%CustomerGroupContribution% %OtherContribution% %TotalContribution%</LABEL><LABEL X="245" Y="%LineY1%" FONT-SIZE="8">%Overhead% %Profit%</LABEL></BODY>', 5, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyReportTotal', 'DailyReportTotal', '<BODY><LABEL X="10" Y="%LineY2%" FONT-SIZE="8">Total</LABEL><LABEL X="50" Y="%LineY2%" FONT-SIZE="8">%SellingValue% %RawMaterialValue% %PackingValue% %Freight%</LABEL><LABEL X="125" Y="%LineY2%" FONT-SIZE="8">%StdLabourHours% %ActualLabourHours% %StdLabourValue% %ActualLabourValue%</LABEL><LABEL X="185" Y="%LineY2%" FONT-SIZE="8">%CustomerGroupContribution% %OtherContribution% %TotalContribution%</LABEL><LABEL X="245" Y="%LineY2%" FONT-SIZE="8">%Overhead% %Profit%</LABEL><LABEL X="10" Y="%LineY7%" FONT-SIZE="8">Non-specific labour %NSLLabourHours% %NSLLabourValue%, all labour %TotalLabourHours% %TotalLabourValue%</LABEL></BODY>', 15, 0, 0, GETDATE()),
    ('PRODUCTION_PRINT_FORMAT', 'DailyFooter', 'DailyFooter', '<FOOTER><LABEL X="10" Y="200" FONT-SIZE="8">%CustomerGroup%</LABEL><LABEL X="260" Y="200" FONT-SIZE="8">%PageNo% / %NumPages%</LABEL></FOOTER></REPORT>', 10, 0, 0, GETDATE())
GO

-- ---- Print layouts: orders, POS and finance printouts ----
-- A printout's plain layout in a Param list is a row a section (Code the section the code asks for, TextField4 its
-- markup, NumField1 its height in mm, NumField2 the page height where the code reads one, NumField3 a text wrap width):
-- the code fills in each section's %...% names and stacks the sections down the page, a line's top at %LineY1%; the
-- first section opens the REPORT and the footer closes it, and lib/Print_Preview draws the LABELs of its sections.
-- The sales invoice (clsSalesOrderPrint): its title and number, customer and date, a row a line, the invoice total (a page that goes on says so).
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRINT_FORMAT', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">%DocumentTitle%</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%InvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL><LABEL X="150" Y="22">%PrintDate%</LABEL></HEADER>', 50, 297, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRINT_FORMAT', 'LineDetail', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%Product%</LABEL><LABEL X="45" Y="%LineY1%">%Description%</LABEL><LABEL X="130" Y="%LineY1%">%QtySupplied%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRINT_FORMAT', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="130" Y="272">%Continued%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRINT_FORMAT', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="130" Y="272">Total</LABEL><LABEL X="170" Y="272">%TotalAmount%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
-- The sales credit note on its own layout (clsSalesOrderPrint, when the SALES_ORDER default USE_ALT_CREDIT_NOTE_FORMAT is Yes): as the sales invoice, titled a credit note.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_CREDIT_PRINT_FORMAT', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Credit Note</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%InvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL><LABEL X="150" Y="22">%PrintDate%</LABEL></HEADER>', 50, 297, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_CREDIT_PRINT_FORMAT', 'LineDetail', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%Product%</LABEL><LABEL X="45" Y="%LineY1%">%Description%</LABEL><LABEL X="130" Y="%LineY1%">%QtySupplied%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_CREDIT_PRINT_FORMAT', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="130" Y="272">%Continued%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_CREDIT_PRINT_FORMAT', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="130" Y="272">Total</LABEL><LABEL X="170" Y="272">%TotalAmount%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
-- The debtor statement of invoices only (clsDebtorAccountPrint, when the DEBTOR default STATEMENT_INVOICEONLY is Yes): the debtor and period, a row an invoice with what is still owing, the total due.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Statement</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%DebtorNo%</LABEL><LABEL X="10" Y="22">%DebtorName%</LABEL><LABEL X="150" Y="22">%StatementPeriod%</LABEL></HEADER>', 50, 297, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY', 'LineDetail', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%RecDate%</LABEL><LABEL X="45" Y="%LineY1%">%TransType% %Reference%</LABEL><LABEL X="130" Y="%LineY1%">%TxnAmount%</LABEL><LABEL X="170" Y="%LineY1%">%OS_BALANCE%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="130" Y="272">Continued</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="130" Y="272">Total due</LABEL><LABEL X="170" Y="272">%TOTALDUE%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
-- The pro forma invoice of a sales order or quote (clsSalesOrderProFormaInvoice): its number (the order number until one is reserved), customer and date, a row a line, the total.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRO_FORMA_PRINT_FORMAT', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">%DocumentTitle%</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%InvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL><LABEL X="150" Y="22">%OrderDate%</LABEL></HEADER>', 50, 297, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRO_FORMA_PRINT_FORMAT', 'LineDetail', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%Product%</LABEL><LABEL X="45" Y="%LineY1%">%Description%</LABEL><LABEL X="130" Y="%LineY1%">%QtyOrdered%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRO_FORMA_PRINT_FORMAT', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="130" Y="272">%Continued%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('SALES_ORD_PRO_FORMA_PRINT_FORMAT', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="130" Y="272">Total</LABEL><LABEL X="170" Y="272">%TotalAmount%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
-- The purchase credit invoice (clsPurchaseCreditPrint): the invoice number, supplier and credit number, a row a line, the total.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PURCHASE_CREDIT_INVOICE_PRINT_FORMAT', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Purchase Credit</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%InvoiceNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL><LABEL X="150" Y="22">%PurchaseCreditNo%</LABEL></HEADER>', 50, 297, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PURCHASE_CREDIT_INVOICE_PRINT_FORMAT', 'LineDetail', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%Product%</LABEL><LABEL X="45" Y="%LineY1%">%Description%</LABEL><LABEL X="130" Y="%LineY1%">%QtyCredited%</LABEL><LABEL X="170" Y="%LineY1%">%LineTotal%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PURCHASE_CREDIT_INVOICE_PRINT_FORMAT', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="130" Y="272">Continued</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PURCHASE_CREDIT_INVOICE_PRINT_FORMAT', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="130" Y="272">Total</LABEL><LABEL X="170" Y="272">%TotalAmount%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
-- The cash receipt (clsPrintCashReceipt): its number, debtor and date, a row a document paid, the amount received.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CASH_RECEIPT_PRINT_FORMAT', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Receipt</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%CashReceiptNo%</LABEL><LABEL X="10" Y="22">%DebtorName%</LABEL><LABEL X="150" Y="22">%ReceiptDate%</LABEL></HEADER>', 50, 297, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CASH_RECEIPT_PRINT_FORMAT', 'LineDetail', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%DocumentNo%</LABEL><LABEL X="45" Y="%LineY1%">%Reference%</LABEL><LABEL X="130" Y="%LineY1%">%DocumentDate%</LABEL><LABEL X="170" Y="%LineY1%">%Amount%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CASH_RECEIPT_PRINT_FORMAT', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="130" Y="272">Continued</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CASH_RECEIPT_PRINT_FORMAT', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="130" Y="272">Total</LABEL><LABEL X="170" Y="272">%TotalAmount%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
-- The prompt payment (clsPrintPromptPayment): its number, payee and date, a row a line paid and a row a distribution, the amount paid.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PROMPT_PAYMENT_PRINT_FORMAT', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Payment</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%PromptPaymentNo%</LABEL><LABEL X="10" Y="22">%PayeeName%</LABEL><LABEL X="150" Y="22">%PaymentDate%</LABEL></HEADER>', 50, 297, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PROMPT_PAYMENT_PRINT_FORMAT', 'InvoiceLineDetail', 'Invoice line', '<BODY><LABEL X="10" Y="%LineY1%">%Reference%</LABEL><LABEL X="45" Y="%LineY1%">%Description%</LABEL><LABEL X="130" Y="%LineY1%">%InvoiceDate%</LABEL><LABEL X="170" Y="%LineY1%">%TotalAmount%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PROMPT_PAYMENT_PRINT_FORMAT', 'DistLineDetail', 'Distribution line', '<BODY><LABEL X="10" Y="%LineY1%">%AccountNo%</LABEL><LABEL X="45" Y="%LineY1%">%Description%</LABEL><LABEL X="170" Y="%LineY1%">%Amount%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PROMPT_PAYMENT_PRINT_FORMAT', 'PageFooter', 'Page footer', '<FOOTER><LABEL X="130" Y="272">Continued</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('PROMPT_PAYMENT_PRINT_FORMAT', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="130" Y="272">Total</LABEL><LABEL X="170" Y="272">%TotalAmount%</LABEL><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 25, 0, 0, GETDATE())
GO
-- The bank deposit slip (clsBankDepositPrint): the account deposited to, a row a cheque, the totals of cheques, cash and all.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BANK_DEPOSIT_PRINT_FORMAT', 'DOCUMENT_HEADER', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Bank Deposit</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%DatePrinted%</LABEL><LABEL X="10" Y="22">%AccountName%</LABEL><LABEL X="100" Y="22">%BSBNo% %AccountNo%</LABEL></HEADER>', 50, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BANK_DEPOSIT_PRINT_FORMAT', 'LINE_DETAIL', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%ChequeNo%</LABEL><LABEL X="45" Y="%LineY1%">%Drawer% %Bank%</LABEL><LABEL X="170" Y="%LineY1%">%Amount%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BANK_DEPOSIT_PRINT_FORMAT', 'TOTALS', 'Totals', '<BODY><LABEL X="130" Y="%LineY1%">Cheques %TotalCheques%</LABEL><LABEL X="130" Y="%LineY2%">Cash %TotalCash%</LABEL><LABEL X="130" Y="%LineY3%">Total %TotalReceipts%</LABEL></BODY>', 20, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BANK_DEPOSIT_PRINT_FORMAT', 'DOCUMENT_FOOTER', 'Document footer', '<FOOTER><LABEL X="10" Y="285">Page %PageNo% of %NumPages%</LABEL></FOOTER></REPORT>', 15, 0, 0, GETDATE())
GO
-- The customer order pick slip and despatch docket (clsCustomerOrderPickSlip): the title and order number, customer and date, a row a line (ordered and shipped), the docket copy name.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CUSTOMER_PICK_SLIP', 'Document Header', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">%DocumentTitle%</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%OrderNo%</LABEL><LABEL X="10" Y="22">%CustName%</LABEL><LABEL X="150" Y="22">%OrderDate%</LABEL></HEADER>', 50, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CUSTOMER_PICK_SLIP', 'Line Detail', 'Line', '<BODY><LABEL X="10" Y="%LineY1%">%Product%</LABEL><LABEL X="45" Y="%LineY1%">%Description%</LABEL><LABEL X="130" Y="%LineY1%">%QtyOrd%</LABEL><LABEL X="170" Y="%LineY1%">%QtyShipped%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CUSTOMER_PICK_SLIP', 'Document Footer', 'Document footer', '<FOOTER><LABEL X="10" Y="285">Page %PageNo%</LABEL></FOOTER></REPORT>', 15, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('CUSTOMER_PICK_SLIP', 'DD_Document Footer', 'Despatch docket footer', '<FOOTER><LABEL X="10" Y="278">%CopyType%</LABEL><LABEL X="10" Y="285">Page %PageNo%</LABEL></FOOTER></REPORT>', 20, 0, 0, GETDATE())
GO
-- The customer orders' bulk pick slip (clsCustOrderBulkPickSlip): the slip number, warehouse, a row a bin and under it a row an order line taken from it.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BULK_PICKSLIP_PRINTING_FORMAT', 'DocumentHeader', 'Document header', '<REPORT WIDTH="210" HEIGHT="297"><HEADER><LABEL X="10" Y="10" FONT-SIZE="14">Bulk Pick Slip</LABEL><LABEL X="150" Y="10" FONT-SIZE="14">%SlipNumber%</LABEL><LABEL X="10" Y="22">%WarehouseDetails%</LABEL></HEADER>', 50, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BULK_PICKSLIP_PRINTING_FORMAT', 'Bin Line', 'Bin line', '<BODY><LABEL X="10" Y="%LineY1%">%BinLocationCode%</LABEL><LABEL X="45" Y="%LineY1%">%Product% %Description%</LABEL><LABEL X="130" Y="%LineY1%">%Batch%</LABEL><LABEL X="170" Y="%LineY1%">%TotalQty%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BULK_PICKSLIP_PRINTING_FORMAT', 'Order Line', 'Order line', '<BODY><LABEL X="45" Y="%LineY1%">%OrderNo% %LineNo%</LABEL><LABEL X="130" Y="%LineY1%">%DelArea%</LABEL><LABEL X="170" Y="%LineY1%">%QtyShipped%</LABEL></BODY>', 6, 0, 0, GETDATE())
GO
INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [NumField2], [NumField3], [LastUpdated]) VALUES ('BULK_PICKSLIP_PRINTING_FORMAT', 'DocumentFooter', 'Document footer', '<FOOTER><LABEL X="10" Y="285">Page %PageNo%</LABEL><LABEL X="130" Y="285">%PrintedBy% %PrintWhen%</LABEL></FOOTER></REPORT>', 15, 0, 0, GETDATE())
GO
-- The print layouts loaded by name ([PrintingFormat]: Report the REPORT of sections drawn over the first table that
-- SQL_Statement returns, DATA a column of its row, a REPEAT section a row of each line; the %...% names in SQL_Statement
-- are the values the caller hands over).
-- The remittance advice of a creditor payment (clsCreditorPayment.PrintRemittanceToPDF, %PaymentID%): the payment number,
-- creditor and date, a row a document paid, the amount paid.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('REMITTANCE_ADVICE_PRINT',
 '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10" FONT-SIZE="14">Remittance Advice</LABEL><DATA X="150" Y="10" FONT-SIZE="14">PaymentNo</DATA><DATA X="10" Y="22">CreditorName</DATA><DATA X="150" Y="22" FORMAT="dd/MM/yyyy">PaymentDate</DATA></HEADER><BODY HEIGHT="210" REPEAT="TRUE" REPEAT-ROW-HEIGHT="6"><DATA X="10" Y="0">PaymentReference</DATA><DATA X="170" Y="0" FORMAT="0.00">AmountPaid</DATA></BODY><FOOTER HEIGHT="37"><LABEL X="130" Y="12">Total</LABEL><DATA X="170" Y="12" FORMAT="0.00">TotalAmount</DATA></FOOTER></REPORT>',
 '<|START|=Table>SELECT H.[PaymentNo], C.[Name] AS [CreditorName], H.[PaymentDate], H.[TotalAmount], L.[PaymentReference], L.[AmountPaid] FROM [FMS_CreditorPaymentsHeader] H LEFT JOIN [Creditor] C ON C.[ID] = H.[CreditorID] LEFT JOIN [FMS_CreditorPaymentsLines] L ON L.[CreditorPaymentsHeaderID] = H.[ID] WHERE H.[ID] = %PaymentID% ORDER BY L.[ID]<|END|>', GETDATE())
GO
-- The bank reconciliation of a bank account and of a GL account (clsBankReconciliation.PrintBankReconciliation,
-- %BankReconciliationID%): the statement number, account and date, the opening and closing balances.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('FMS_BankReconciliation',
 '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10" FONT-SIZE="14">Bank Reconciliation</LABEL><DATA X="150" Y="10" FONT-SIZE="14">StatementNo</DATA><DATA X="10" Y="22">AccountName</DATA><DATA X="150" Y="22" FORMAT="dd/MM/yyyy">StatementDate</DATA></HEADER><BODY HEIGHT="30"><LABEL X="10" Y="0">Opening balance</LABEL><DATA X="170" Y="0" FORMAT="0.00">OpeningBalance</DATA><LABEL X="10" Y="6">Closing balance</LABEL><DATA X="170" Y="6" FORMAT="0.00">ClosingBalance</DATA></BODY></REPORT>',
 '<|START|=Table>SELECT R.[StatementNo], B.[AccountName], R.[StatementDate], R.[OpeningBalance], R.[ClosingBalance] FROM [FMS_BankReconciliation] R LEFT JOIN [FMS_BankAccount] B ON B.[ID] = R.[BankAccountID] WHERE R.[ID] = %BankReconciliationID%<|END|>', GETDATE())
GO
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) VALUES ('FMS_GLAccountReconciliation',
 '<REPORT WIDTH="210" HEIGHT="297"><HEADER HEIGHT="50"><LABEL X="10" Y="10" FONT-SIZE="14">GL Account Reconciliation</LABEL><DATA X="150" Y="10" FONT-SIZE="14">StatementNo</DATA><DATA X="10" Y="22">GL_AccountNo</DATA><DATA X="150" Y="22" FORMAT="dd/MM/yyyy">StatementDate</DATA></HEADER><BODY HEIGHT="30"><LABEL X="10" Y="0">Opening balance</LABEL><DATA X="170" Y="0" FORMAT="0.00">OpeningBalance</DATA><LABEL X="10" Y="6">Closing balance</LABEL><DATA X="170" Y="6" FORMAT="0.00">ClosingBalance</DATA></BODY></REPORT>',
 '<|START|=Table>SELECT R.[StatementNo], G.[GL_AccountNo], R.[StatementDate], R.[OpeningBalance], R.[ClosingBalance] FROM [FMS_BankReconciliation] R LEFT JOIN [FMS_GL_Account] G ON G.[ID] = R.[GLAccountID] WHERE R.[ID] = %BankReconciliationID%<|END|>', GETDATE())
GO

-- ==== The shared classes (codes, files, SMS, employees, preferences, ...): tables, functions and stored statements ====
-- Stored statement grdStockPutawayProduct (clsPutAwayLine.GetPutAwayLines): the product lines of a put-away (%PutAwayID%),
-- every column Populate_WMS_PutAwayLine reads, with the product and unit the grid shows (%LangID%) and its tick column (%IsSelected%).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title])
VALUES ('grdStockPutawayProduct',
    'SELECT %IsSelected% AS [IsSelected], PAL.[ID], PAL.[PutAwayID], PAL.[PrincipalID], PAL.[ProductID], Product.[Code] AS [ProductCode],
        CASE WHEN Product_ML.[ID] IS NULL THEN Product.[LongDescription] ELSE Product_ML.[LongDescription] END AS [ProductDescription],
        PAL.[UOMID], UOM.[Code] AS [UOMCode], PAL.[StockQty], PAL.[PickedQty]
    FROM [WMS_PutAwayLine] PAL
    LEFT JOIN [Product] ON Product.[ID] = PAL.[ProductID]
    LEFT JOIN [Product_ML] ON (Product_ML.[ProductID] = Product.[ID] AND Product_ML.[LanguageID] = %LangID%)
    LEFT JOIN [Param] UOM ON UOM.[ID] = PAL.[UOMID]
    WHERE PAL.[PutAwayID] = %PutAwayID%',
    'PAL.[ID]', 0, 0, 0, 0, 0, 'The product lines of one put-away', 'Put-away products')
GO
-- Employee type codes per parameter list (cls_CodeList.SetValues reads them by ParamID, in code order).
CREATE TABLE [Employee_Types] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(255) NOT NULL DEFAULT '',
    [Description] NVARCHAR(255) NOT NULL DEFAULT '',
    [ParamID] INT NOT NULL DEFAULT 0
)
GO

-- ==== Numbering: the AUTO_NUMBER row of each number src/ draws ====
-- ---- The AUTO_NUMBER rows (numbering) ----
-- One row for each number src/ draws through clsCommonFunctions.GenerateNumber: TextField1 and TextField2 the table
-- and column of the INSERT that stores the number, TextField3 the prefix (some callers pass their own: a depot,
-- warehouse, VIN prefix or parent number), TextField4 the suffix, NumField1 the digits and NumField2 the first number.
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [TextField2], [TextField3], [TextField4], [NumField1], [NumField2]) VALUES
    ('AUTO_NUMBER', 'ASSET', 'Asset', 'AMS_Asset', 'AssetNo', 'AS', '', 4, 1),
    ('AUTO_NUMBER', 'BANK_DEPOSIT', 'Bank deposit', 'FMS_BankDeposit', 'DepositNo', 'DEP', '', 4, 1),
    ('AUTO_NUMBER', 'BANK_RECONCILIATION', 'Bank reconciliation', 'FMS_BankReconciliation', 'ReconciliationNo', 'BR', '', 4, 1),
    ('AUTO_NUMBER', 'BANK_RECONCILIATION_STATEMENTNO', 'Bank statement', 'FMS_BankReconciliation', 'StatementNo', 'ST', '', 4, 1),
    ('AUTO_NUMBER', 'PRE_BANK_RECONCILIATION', 'Bank reconciliation folio', 'FMS_BankReconciliation', 'FolioNo', 'BRF', '', 4, 1),
    ('AUTO_NUMBER', 'BARCODE_NUMBER', 'Barcode', 'BarcodeNumber', 'Barcode', 'BC', '', 4, 1),
    ('AUTO_NUMBER', 'BATCH_CARD', 'Batch card', 'FML_BatchCard', 'BatchNumber', 'B', '', 4, 1),
    ('AUTO_NUMBER', 'BATCH_CARD_SUB', 'Sub batch card', 'FML_BatchCard', 'BatchNumber', 'SB', '', 4, 1),
    ('AUTO_NUMBER', 'BATCH_PICK_JOB', 'Batch pick job', 'FML_BatchPickJob', 'PickNumber', 'P', '', 4, 1),
    ('AUTO_NUMBER', 'CASH_RECEIPT', 'Cash receipt', 'FMS_CashReceiptsHeader', 'ReceiptNo', 'R', '', 4, 1),
    ('AUTO_NUMBER', 'PRE_CASH_RECEIPT', 'Cash receipt folio', 'FMS_CashReceiptsHeader', 'FolioNo', 'PR', '', 4, 1),
    ('AUTO_NUMBER', 'CN_PICKUP_REQUEST', 'Pickup request', 'TMS_CNPickupRequest', 'Consignment_Number', 'PR', '', 4, 1),
    ('AUTO_NUMBER', 'COMMON_NUMBER', 'Common number', 'CommonNumber', 'DocNumber', 'J', '', 4, 1),
    ('AUTO_NUMBER', 'COMPANY_FATIGUE_RULE', 'Company fatigue rule', 'TMS_CompanyFatigueRule', 'RuleNo', 'C', '', 4, 1),
    ('AUTO_NUMBER', 'CONSIGNMENT', 'Consignment', 'TMS_Consignment', 'Consignment_Number', 'CN', '', 6, 1),
    ('AUTO_NUMBER', 'CONSIGNMENT_BOOKING', 'Booked consignment', 'TMS_Consignment', 'Consignment_Number', 'BK', '', 6, 1),
    ('AUTO_NUMBER', 'CONSOLIDATED_CONSIGNMENT', 'Consolidated consignment', 'TMS_Consignment', 'Consignment_Number', 'CC', '', 4, 1),
    ('AUTO_NUMBER', 'CONSIGNMENT_CREDIT', 'Consignment credit', 'TMS_CNCredit', 'ConsignCreditNo', 'CC', '', 4, 1),
    ('AUTO_NUMBER', 'CONSIGNMENT_TEMPLATE', 'Consignment template', 'TMS_ConsignmentTemplate', 'Consignment_Number', 'T', '', 4, 1),
    ('AUTO_NUMBER', 'INVOICE', 'Invoice', 'FMS_InvoiceHeader', 'InvoiceNo', 'INV', '', 4, 1),
    ('AUTO_NUMBER', 'CREDIT_NOTES', 'Credit note', 'FMS_InvoiceHeader', 'InvoiceNo', 'CRN', '', 4, 1),
    ('AUTO_NUMBER', 'SERVICE_INVOICE', 'Service invoice', 'FMS_InvoiceHeader', 'InvoiceNo', 'SI', '', 4, 1),
    ('AUTO_NUMBER', 'SERVICE_CREDITNOTE', 'Service credit note', 'FMS_InvoiceHeader', 'InvoiceNo', 'SCN', '', 4, 1),
    ('AUTO_NUMBER', 'MANUAL_QUOTE', 'Quote', 'FMS_InvoiceHeader', 'InvoiceNo', 'QU', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_INVOICE', 'Creditor invoice', 'FMS_CreditorInvoice', 'InvoiceNo', 'CI', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_ADJUSTMENT', 'Creditor adjustment note', 'FMS_CreditorInvoice', 'InvoiceNo', 'CA', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_SERVICEINVOICE', 'Creditor service invoice', 'FMS_CreditorInvoice', 'InvoiceNo', 'CS', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_SERVICEADJUSTMENT', 'Creditor service adjustment', 'FMS_CreditorInvoice', 'InvoiceNo', 'CSA', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_INVOICE_TEMPLATE', 'Creditor invoice template', 'FMS_CreditorInvoice', 'InvoiceNo', 'CIT', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_JOURNAL', 'Creditor journal', 'FMS_CreditorJournal', 'JournalNo', 'CJ', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_PAYMENT', 'Creditor payment', 'FMS_CreditorPaymentsHeader', 'PaymentNo', 'CP', '', 4, 1),
    ('AUTO_NUMBER', 'PRE_CREDITOR_PAYMENT', 'Creditor payment folio', 'FMS_CreditorPaymentsHeader', 'FolioNo', 'F', '', 4, 1),
    ('AUTO_NUMBER', 'CREDITOR_PAYMENT_BULK', 'Bulk creditor payment', 'FMS_CreditorPayment_Bulk', 'PaymentNo', 'BP', '', 4, 1),
    ('AUTO_NUMBER', 'PRE_CREDITOR_PAYMENT_BULK', 'Bulk creditor payment folio', 'FMS_CreditorPayment_Bulk', 'FolioNo', 'BF', '', 4, 1),
    ('AUTO_NUMBER', 'CRM_NOTES', 'CRM note', 'CRM_Notes', 'TxnNo', 'CN', '', 4, 1),
    ('AUTO_NUMBER', 'CRM_PROSPECT', 'Prospect', 'Prospect', 'ProspectNo', 'PS', '', 4, 1),
    ('AUTO_NUMBER', 'CUSTOMER_ORDER', 'Customer order', 'CustomerOrder', 'OrderNo', 'CO', '', 6, 1),
    ('AUTO_NUMBER', 'IMS_CUSTOMER_ORDER', 'Customer order (IMS)', 'CustomerOrder', 'OrderNo', 'IO', '', 6, 1),
    ('AUTO_NUMBER', 'CUSTOMER_ORDER_BULK_SLIP', 'Customer order bulk slip', 'CustomerOrderBulkSlip', 'SlipNumber', 'CB', '', 4, 1),
    ('AUTO_NUMBER', 'CYCLE_COUNT_NUMBER', 'Cycle count', 'WMS_CycleCountHeader', 'CountNumber', 'CC', '', 4, 1),
    ('AUTO_NUMBER', 'DEBTOR', 'Debtor', 'Debtor', 'DebtorNo', 'DR', '', 4, 1),
    ('AUTO_NUMBER', 'DEBTOR_JOURNAL', 'Debtor journal', 'FMS_DebtorJournal', 'JournalNo', 'DJ', '', 4, 1),
    ('AUTO_NUMBER', 'DOCUMENTATION', 'Documentation', 'Documentation', 'DocumentationNo', 'DOC', '', 4, 1),
    ('AUTO_NUMBER', 'DRIVER_PAYMENT', 'Driver payment', 'TMS_DriverPayment', 'PaymentNo', 'P', '', 4, 1),
    ('AUTO_NUMBER', 'DRIVER_PAYMT', 'Driver payment header', 'TMS_DriverPaymtHeader', 'PaymentNo', 'DP', '', 4, 1),
    ('AUTO_NUMBER', 'EMAIL_LOG_HEADER', 'E-mail log', 'EmailLogHeader', 'RunningNo', 'EL', '', 4, 1),
    ('AUTO_NUMBER', 'EXPORT_INVBATCHNO', 'Creditor invoice export', 'FMS_CreditorInvoiceExportHeader', 'Export_Number', 'EX', '', 4, 1),
    ('AUTO_NUMBER', 'FATIGUE_RULE', 'Fatigue rule', 'TMS_FatigueRule', 'RuleNo', 'R', '', 4, 1),
    ('AUTO_NUMBER', 'FLEET', 'Fleet', 'Fleet', 'FleetNo', 'T', '', 4, 1),
    ('AUTO_NUMBER', 'FUEL_TRANSACTION', 'Fuel transaction', 'TMS_FuelTransaction', 'TransNumber', 'F', '', 4, 1),
    ('AUTO_NUMBER', 'INVOICE_FINANCE', 'Invoice finance', 'FMS_InvoiceFinance', 'Number', 'IF', '', 4, 1),
    ('AUTO_NUMBER', 'PRE_INVOICE_FINANCE', 'Invoice finance folio', 'FMS_InvoiceFinance', 'FolioNo', 'IFF', '', 4, 1),
    ('AUTO_NUMBER', 'JOURNAL', 'Journal', 'FMS_JournalHeader', 'JournalNo', 'J', '', 4, 1),
    ('AUTO_NUMBER', 'PRE_JOURNAL', 'Journal folio', 'FMS_JournalHeader', 'FolioNo', 'F', '', 4, 1),
    ('AUTO_NUMBER', 'JOURNAL_POSTING_BATCHNO', 'Journal posting batch', 'FMS_JournalHeader', 'BatchNo', 'B', '', 4, 1),
    ('AUTO_NUMBER', 'MANIFEST', 'Manifest', 'TMS_Manifest', 'ManifestNumber', '', '', 5, 1),
    ('AUTO_NUMBER', 'MANIFEST_TEMPLATE', 'Manifest template', 'TMS_ManifestTemplate', 'ManifestNumber', '', '', 5, 1),
    ('AUTO_NUMBER', 'MANUAL_BAS', 'Manual BAS', 'FMS_BAS_ManualEntry', 'BASNo', 'MB', '', 4, 1),
    ('AUTO_NUMBER', 'MANUAL_TAX', 'Manual tax', 'ThaiTax_ManualEntry', 'ManualTaxNo', 'MT', '', 4, 1),
    ('AUTO_NUMBER', 'MASTER_BATCH', 'Master batch', 'FML_MasterBatch', 'BatchNumber', 'M', '', 4, 1),
    ('AUTO_NUMBER', 'MFG_COST_UPDATE', 'Cost update', 'MFG_CostUpdate', 'UpdateNo', 'U', '', 4, 1),
    ('AUTO_NUMBER', 'PRE_MFGCOST_UPDATE', 'Cost update folio', 'MFG_CostUpdate', 'FolioNo', 'F', '', 4, 1),
    ('AUTO_NUMBER', 'MFG_JOB_SUB', 'Sub job', 'MFG_Job', 'JobNumber', 'JS', '', 4, 1),
    ('AUTO_NUMBER', 'MFG_PICK_JOB', 'Manufacturing pick job', 'MFG_PickJob', 'PickNumber', 'P', '', 4, 1),
    ('AUTO_NUMBER', 'MFG_RUN_NUMBER', 'Production run', 'MFG_ProductionSchedule', 'RunNumber', 'R', '', 4, 1),
    ('AUTO_NUMBER', 'VIN_NUMBER', 'VIN', 'MFG_ProductionSchedule', 'VIN', 'VIN', '', 4, 1),
    ('AUTO_NUMBER', 'PALLET_LOAD', 'Pallet load', 'WMS_PalletLoad', 'LoadNo', 'PL', '', 5, 1),
    ('AUTO_NUMBER', 'PRODUCT', 'Product', 'Product', 'Code', 'P', '', 4, 1),
    ('AUTO_NUMBER', 'PRODUCT_STYLE', 'Product style', 'ProductStyle', 'Code', 'P', '', 4, 1),
    ('AUTO_NUMBER', 'PROMPT_PAYMENT', 'Prompt payment', 'FMS_PromptPayment', 'PaymentNo', 'PP', '', 4, 1),
    ('AUTO_NUMBER', 'PURCHASE_ORDER', 'Purchase order', 'PurchaseOrder', 'OrderNo', 'PO', '', 4, 1),
    ('AUTO_NUMBER', 'PURCHASE_ORDER_DIRECT', 'Direct purchase order', 'PurchaseOrder', 'OrderNo', 'PD', '', 4, 1),
    ('AUTO_NUMBER', 'PURCHASE_REQUEST', 'Purchase request', 'PurchaseRequest', 'RequestNo', 'PR', '', 4, 1),
    ('AUTO_NUMBER', 'PURCHASEREQUESTTOORDER', 'Purchase request to order', 'PurchaseRequestToOrder', 'RequestToOrderNo', 'RO', '', 4, 1),
    ('AUTO_NUMBER', 'RMS_RECORD', 'Records management record', 'RMS_Records', 'RecordNo', 'RR', '', 4, 1),
    ('AUTO_NUMBER', 'SALES_ORDER', 'Sales order', 'SalesOrder', 'OrderNo', 'SO', '', 4, 1),
    ('AUTO_NUMBER', 'SALES_CREDIT_NOTE', 'Sales credit note', 'SalesOrder', 'OrderNo', 'SC', '', 4, 1),
    ('AUTO_NUMBER', 'SALES_ORDER_BULK_SLIP', 'Sales order bulk slip', 'SalesOrderBulkSlip', 'SlipNumber', 'BS', '', 4, 1),
    ('AUTO_NUMBER', 'SALES_ORDER_QUOTE', 'Sales order quote', 'SalesOrder_Quote', 'OrderNo', 'SQ', '', 4, 1),
    ('AUTO_NUMBER', 'SALES_ORDER_TEMPLATE', 'Sales order template', 'SalesOrder_Template', 'OrderNo', 'ST', '', 4, 1),
    ('AUTO_NUMBER', 'SERVICE_CHARGE', 'Service charge', 'WMS_ServiceCharge', 'ServiceChargeNo', 'SC', '', 4, 1),
    ('AUTO_NUMBER', 'IMS_SERVICE_CHARGE', 'Service charge (IMS)', 'WMS_ServiceCharge', 'ServiceChargeNo', 'ISC', '', 4, 1),
    ('AUTO_NUMBER', 'STOCKTAKE', 'Stocktake', 'Stocktake', 'SnapshotNo', 'ST', '', 4, 1),
    ('AUTO_NUMBER', 'STOCK_ADJUSTMENT', 'Stock adjustment', 'WMS_StockAdjustment', 'AdjustmentNo', 'SA', '', 5, 1),
    ('AUTO_NUMBER', 'STOCK_MOVEMENT', 'Stock movement', 'StockMovement', 'StockMovementNo', 'SM', '', 5, 1),
    ('AUTO_NUMBER', 'STOCK_ORDER', 'Stock order', 'StockOrder', 'OrderNo', 'SO', '', 4, 1),
    ('AUTO_NUMBER', 'STOCK_RETURN', 'Stock return', 'StockOrder', 'OrderNo', 'SR', '', 4, 1),
    ('AUTO_NUMBER', 'STOCK_PUTAWAY', 'Put-away', 'WMS_PutAway', 'PutAwayNo', 'PA', '', 4, 1),
    ('AUTO_NUMBER', 'STOCK_REGRADE', 'Stock regrade', 'StockRegrade', 'RegradeNo', 'RG', '', 4, 1),
    ('AUTO_NUMBER', 'STOCK_REORDER', 'Stock reorder', 'StockReOrder', 'StockReOrderNo', 'RO', '', 4, 1),
    ('AUTO_NUMBER', 'STORAGE_CHARGE', 'Storage charge', 'WMS_StorageCharge', 'StorageChargeNo', 'STC', '', 4, 1),
    ('AUTO_NUMBER', 'SUBASSET', 'Sub-asset', 'AMS_SubAsset', 'SubAssetNo', 'S', '', 4, 1),
    ('AUTO_NUMBER', 'SUBCONTRACTOR_PAYMENT', 'Subcontractor payment', 'SubcontractorPaymentHeader', 'PaymentNo', 'SP', '', 4, 1),
    ('AUTO_NUMBER', 'SUPPORT_NOTES', 'Support note', 'Support_Notes', 'TxnNo', 'SN', '', 5, 1),
    ('AUTO_NUMBER', 'TRIP_PLAN', 'Trip plan', 'TMS_TripPlan', 'TripPlanNo', 'TP', '', 4, 1),
    ('AUTO_NUMBER', 'TYREREPAIRS', 'Tyre repair', 'TMS_TyreRepairs', 'RepairNo', 'TR', '', 4, 1),
    ('AUTO_NUMBER', 'VOUCHER', 'Voucher', 'Vouchers', 'VoucherNo', 'V', '', 4, 1),
    ('AUTO_NUMBER', 'WELNEVIK_REGISTER', 'Register', 'WELNEVIKRegisterHeader', 'RegisterNo', 'W', '', 4, 1),
    ('AUTO_NUMBER', 'WITHHOLDINGTAXFORM', 'Withholding tax form', 'FMS_WithholdingTaxForm', 'WTFormNumber', 'WT', '', 4, 1),
    ('AUTO_NUMBER', 'WMS_CONSOL_CHARGE', 'Consolidated charge', 'WMS_ConsolCharge', 'ChargeNo', 'CH', '', 4, 1)
GO

-- ==== Code lists read by an enum value: transport, warehouse and manufacturing ====
-- ASSET_TRANSACTION_TYPE (eAssetTransactionType): clsAsset by NumField1, clsAssetDepreciation by Code "4".
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ASSET_TRANSACTION_TYPE', '1', 'Initial', 1),
    ('ASSET_TRANSACTION_TYPE', '2', 'Update', 2), ('ASSET_TRANSACTION_TYPE', '3', 'Disposal', 3), ('ASSET_TRANSACTION_TYPE', '4', 'Depreciation', 4),
    ('ASSET_TRANSACTION_TYPE', '5', 'Transfer', 5), ('ASSET_TRANSACTION_TYPE', '6', 'Reverse disposal', 6)
GO
-- BARCODE_SCAN_ACTION (eBarcodeScanAction): clsTMSPOP, clsTMSPOD and clsTMS_Manifest by Value and NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('BARCODE_SCAN_ACTION', 'ONTOMANIFEST', 'Onto manifest', 1, '1'),
    ('BARCODE_SCAN_ACTION', 'INTODEPOT', 'Into depot', 3, '3'), ('BARCODE_SCAN_ACTION', 'AUDITSCAN', 'Audit scan', 4, '4'),
    ('BARCODE_SCAN_ACTION', 'INBOUNDSCAN', 'Inbound scan', 5, '5'), ('BARCODE_SCAN_ACTION', 'DELIVERY', 'Delivery', 6, '6'),
    ('BARCODE_SCAN_ACTION', 'REMOVE', 'Remove', 7, '7'), ('BARCODE_SCAN_ACTION', 'NOTDELIVERED', 'Not delivered', 8, '8'),
    ('BARCODE_SCAN_ACTION', 'PICKEDUP', 'Picked up', 9, '9'), ('BARCODE_SCAN_ACTION', 'NOTPICKEDUP', 'Not picked up', 10, '10'),
    ('BARCODE_SCAN_ACTION', 'ONBOARDFORDELIVERY', 'On board for delivery', 11, '11'),
    ('BARCODE_SCAN_ACTION', 'CUSTDESPATCH', 'Customer despatch', 12, '12'), ('BARCODE_SCAN_ACTION', 'SPLIT_TRACKING', 'Split tracking', 13, '13')
GO
-- BATCH_PICK_JOB_STATUS (eBatchPickJobStatus): clsBatchPickJob by Value, clsBatchCardPartsUsed and clsBatchPickJobBatchBin by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('BATCH_PICK_JOB_STATUS', 'PICKGENERATED', 'Pick generated', 1, '1'),
    ('BATCH_PICK_JOB_STATUS', 'ISSUED', 'Issued', 2, '2'), ('BATCH_PICK_JOB_STATUS', 'COMPLETED', 'Completed', 3, '3')
GO
-- CHASSIS_STATUS (eChassisStatus): clsMFGChassis and clsMFGJob by NumField1 and Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('CHASSIS_STATUS', 'CREDITNOTE', 'Credit note', 1, '1'),
    ('CHASSIS_STATUS', 'INVOICE', 'Invoice', 2, '2'), ('CHASSIS_STATUS', 'INSTOCK', 'In stock', 3, '3'),
    ('CHASSIS_STATUS', 'CONSIGNMENT', 'Consignment', 4, '4'), ('CHASSIS_STATUS', 'ONORDER', 'On order', 5, '5'),
    ('CHASSIS_STATUS', 'PRODUCTION', 'Production', 6, '6'), ('CHASSIS_STATUS', 'REPAIR', 'Repair', 7, '7'),
    ('CHASSIS_STATUS', 'SCRAPPED', 'Scrapped', 8, '8'), ('CHASSIS_STATUS', 'RETURNED', 'Returned', 9, '9'),
    ('CHASSIS_STATUS', 'VOID', 'Void', 10, '10')
GO
-- CONSIGNMENT_CREDIT_STATUS (e_ConsignCreditStatus): clsConsignCreditStatusVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGNMENT_CREDIT_STATUS', 'ENTERED', 'Entered', 1),
    ('CONSIGNMENT_CREDIT_STATUS', 'PRICED', 'Priced', 2), ('CONSIGNMENT_CREDIT_STATUS', 'READYTOINVOICE', 'Ready to invoice', 3),
    ('CONSIGNMENT_CREDIT_STATUS', 'PREINVOICE', 'Pre invoice', 4), ('CONSIGNMENT_CREDIT_STATUS', 'INVOICED', 'Invoiced', 5),
    ('CONSIGNMENT_CREDIT_STATUS', 'CANCELLED', 'Cancelled', 6)
GO
-- CONSIGNMENT_NUMBER_STATUS (eConsignmentNumberStatus): clsConsignmentNumberStatus by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGNMENT_NUMBER_STATUS', 'AVAILABLE', 'Available', 1),
    ('CONSIGNMENT_NUMBER_STATUS', 'USED', 'Used', 2), ('CONSIGNMENT_NUMBER_STATUS', 'CANCELLED', 'Cancelled', 3)
GO
-- CONSIGN_FIN_STATUS (eConsignFinStatus): clsConsignmentFinancialStatusVar and the consignment classes by NumField1 and Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('CONSIGN_FIN_STATUS', 'CANCELLED', 'Cancelled', -1, '-1'),
    ('CONSIGN_FIN_STATUS', 'ENTERED', 'Entered', 0, '0'), ('CONSIGN_FIN_STATUS', 'PRICED', 'Priced', 1, '1'),
    ('CONSIGN_FIN_STATUS', 'QUOTED', 'Quoted', 2, '2'), ('CONSIGN_FIN_STATUS', 'READY', 'Ready', 3, '3'),
    ('CONSIGN_FIN_STATUS', 'PREINVOICE', 'Pre invoice', 4, '4'), ('CONSIGN_FIN_STATUS', 'INVOICED', 'Invoiced', 5, '5'),
    ('CONSIGN_FIN_STATUS', 'COMPLETED', 'Completed', 6, '6'), ('CONSIGN_FIN_STATUS', 'CREDITTED', 'Credited', 7, '7'),
    ('CONSIGN_FIN_STATUS', 'FINAL_RATED', 'Final rated', 8, '8'), ('CONSIGN_FIN_STATUS', 'STATEMENTED', 'Statemented', 9, '9')
GO
-- CONSIGN_OPER_STATUS (eConsignOperStatus): clsConsignmentStatusVar and the consignment classes by NumField1 and Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('CONSIGN_OPER_STATUS', 'PENDING', 'Pending', -3, '-3'),
    ('CONSIGN_OPER_STATUS', 'EXCEPTION', 'Exception', -2, '-2'), ('CONSIGN_OPER_STATUS', 'CANCELLED', 'Cancelled', -1, '-1'),
    ('CONSIGN_OPER_STATUS', 'ENTERED', 'Entered', 0, '0'), ('CONSIGN_OPER_STATUS', 'SCHEDULED', 'Scheduled', 1, '1'),
    ('CONSIGN_OPER_STATUS', 'CONFIRMED', 'Confirmed', 2, '2'), ('CONSIGN_OPER_STATUS', 'MANIFESTED', 'Manifested', 3, '3'),
    ('CONSIGN_OPER_STATUS', 'ARRIVED', 'Arrived', 4, '4'), ('CONSIGN_OPER_STATUS', 'DELIVERED', 'Delivered', 5, '5'),
    ('CONSIGN_OPER_STATUS', 'POD', 'POD', 6, '6'), ('CONSIGN_OPER_STATUS', 'NOPOD', 'No POD', 7, '7'),
    ('CONSIGN_OPER_STATUS', 'ACCOUNTINGONLY', 'Accounting only', 8, '8'), ('CONSIGN_OPER_STATUS', 'STUCKUP', 'Stuck up', 9, '9'),
    ('CONSIGN_OPER_STATUS', 'ONHOLD', 'On hold', 10, '10'), ('CONSIGN_OPER_STATUS', 'CONTAINERSREQUIRED', 'Containers required', 11, '11'),
    ('CONSIGN_OPER_STATUS', 'CONTAINERSSUPPLIED', 'Containers supplied', 12, '12'),
    ('CONSIGN_OPER_STATUS', 'CONTAINERRETURNREQUIRED', 'Container return required', 13, '13'),
    ('CONSIGN_OPER_STATUS', 'RUNSHEET', 'Runsheet', 20, '20'), ('CONSIGN_OPER_STATUS', 'WEBDRAFT', 'Web draft', 30, '30'),
    ('CONSIGN_OPER_STATUS', 'INTRANSITFULL', 'In transit full', 14, '14'),
    ('CONSIGN_OPER_STATUS', 'INTRANSITPARTIAL', 'In transit partial', 15, '15'), ('CONSIGN_OPER_STATUS', 'INVOICED', 'Invoiced', 16, '16'),
    ('CONSIGN_OPER_STATUS', 'DOCCREATED', 'Doc created', 17, '17'), ('CONSIGN_OPER_STATUS', 'PICKED', 'Picked', 18, '18'),
    ('CONSIGN_OPER_STATUS', 'DESPATCHED', 'Despatched', 19, '19'), ('CONSIGN_OPER_STATUS', 'INTRANSIT', 'In transit', 21, '21'),
    ('CONSIGN_OPER_STATUS', 'CREATED', 'Created', 22, '22'), ('CONSIGN_OPER_STATUS', 'REQUIRED', 'Required', 23, '23'),
    ('CONSIGN_OPER_STATUS', 'COMPLETED', 'Completed', 24, '24'), ('CONSIGN_OPER_STATUS', 'NONESET', 'None set', 25, '25'),
    ('CONSIGN_OPER_STATUS', 'INCUSTOMERSTORE', 'In customer store', 26, '26'), ('CONSIGN_OPER_STATUS', 'NONDELIV', 'Not delivered', 27, '27')
GO
-- COST_UPDATE_METHOD (eCostUpdateMethod): clsCostUpdateMethodVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('COST_UPDATE_METHOD', 'AVERAGE', 'Average', 1),
    ('COST_UPDATE_METHOD', 'STANDARD', 'Standard', 2), ('COST_UPDATE_METHOD', 'LASTCOST', 'Last cost', 3)
GO
-- CUSTOMER_ORDER_FINANCIAL_STATUS (eCustOrdFinancialStatus): clsWMS_Variables, clsWMSConsolCharge and clsCustomerOrder by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'ENTERED', 'Entered', 1),
    ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'PRICED', 'Priced', 2), ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'READYTOINVOICE', 'Ready to invoice', 3),
    ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'PREINVOICE', 'Pre invoice', 4), ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'INVOICED', 'Invoiced', 5),
    ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'CANCELLED', 'Cancelled', 6), ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'PROCESSED', 'Processed', 7),
    ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'NONINVOICEABLE', 'Non invoiceable', 8),
    ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'CANCELLED_NOT_PAID', 'Cancelled not paid', 9),
    ('CUSTOMER_ORDER_FINANCIAL_STATUS', 'INTRANSIT', 'In transit', 10)
GO
-- CUSTOMER_ORDER_PHYSICAL_STATUS (eCustOrdPhysicalStatus): clsStockOrder, clsStocktake, clsWMSConsolCharge and the order classes by NumField1 and Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'ENTERED', 'Entered', 1, '1'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'CONFIRMED', 'Confirmed', 2, '2'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'PICKJOBGENERATED', 'Pick job generated', 3, '3'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'PARTPICKED', 'Part picked', 4, '4'), ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'PICKED', 'Picked', 5, '5'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'DESPATCHED', 'Despatched', 6, '6'), ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'DELIVERED', 'Delivered', 7, '7'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'CANCELLED', 'Cancelled', 8, '8'), ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'INTRANSIT', 'In transit', 9, '9'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'EXCEPTION', 'Exception', 10, '10'), ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'MERGED', 'Merged', 11, '11'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'DELETED', 'Deleted', 12, '12'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'OPENPICKTICKETS', 'Open pick tickets', 13, '13'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'AWAITING_PICKING', 'Awaiting picking', 14, '14'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'UNALLOCATED', 'Unallocated', 15, '15'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'ALLOCATED', 'Allocated', 16, '16'), ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'COMPLETE', 'Complete', 17, '17'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'DESPATCHNOTECREATED', 'Despatch note created', 18, '18'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'FUNDINGCONFIRMED', 'Funding confirmed', 19, '19'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'BULKPICKCOMPLETE', 'Bulk pick complete', 20, '20'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'BULKPICKASSIGNEDCOMPLETE', 'Bulk pick assigned complete', 21, '21'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'ONHOLD', 'On hold', 22, '22'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'FAILEDCOURIERPICKUP', 'Failed courier pickup', 23, '23'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'PARTALLOCATED', 'Part allocated', 24, '24'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'COMPOSING', 'Composing', 25, '25'), ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'CHECKING', 'Checking', 26, '26'),
    ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'READYFORDESPATCH', 'Ready for despatch', 27, '27')
GO
-- DATA_TYPE (enumDataType): clsGS1Barcode by Value, clsImport by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('DATA_TYPE', 'STRING', 'String', 1, '1'),
    ('DATA_TYPE', 'DATE', 'Date', 2, '2'), ('DATA_TYPE', 'NUMBER', 'Number', 3, '3')
GO
-- DEF_DISPLAY_IN_TREE (Products): clsBOM and clsFormula by NumField1 (clsParamVar.Products).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEF_DISPLAY_IN_TREE', 'CODE', 'Code', 0),
    ('DEF_DISPLAY_IN_TREE', 'DESCRIPTION', 'Description', 1), ('DEF_DISPLAY_IN_TREE', 'CODEANDDESCRIPTION', 'Code and description', 2)
GO
-- DOCUMENT_REF_TYPE (eDocumentReferenceType): clsTMSInvoicePrint_Detail and the ledger classes by NumField1, clsTMSInvoicePrint by Code "1".
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '1', 'Debtor invoice', 1),
    ('DOCUMENT_REF_TYPE', '2', 'Journal', 2), ('DOCUMENT_REF_TYPE', '3', 'Debtor receipt', 3), ('DOCUMENT_REF_TYPE', '4', 'Credit', 4),
    ('DOCUMENT_REF_TYPE', '5', 'Un allocated cash', 5), ('DOCUMENT_REF_TYPE', '6', 'Un allocated discount', 6),
    ('DOCUMENT_REF_TYPE', '7', 'Creditor payment', 7), ('DOCUMENT_REF_TYPE', '8', 'Creditor invoice', 8),
    ('DOCUMENT_REF_TYPE', '9', 'Un allocated payment', 9), ('DOCUMENT_REF_TYPE', '10', 'Creditor adjustment note', 10),
    ('DOCUMENT_REF_TYPE', '11', 'Creditor journal', 11), ('DOCUMENT_REF_TYPE', '12', 'Debtor journal', 12),
    ('DOCUMENT_REF_TYPE', '13', 'Debtor initial loading', 13), ('DOCUMENT_REF_TYPE', '14', 'Creditor initial loading', 14),
    ('DOCUMENT_REF_TYPE', '15', 'Reconciliation extra', 15), ('DOCUMENT_REF_TYPE', '16', 'Prompt payment', 16),
    ('DOCUMENT_REF_TYPE', '17', 'Asset depreciation', 17), ('DOCUMENT_REF_TYPE', '18', 'Manual entry', 18),
    ('DOCUMENT_REF_TYPE', '19', 'Creditor payment auto EFT', 19), ('DOCUMENT_REF_TYPE', '20', 'Debtor unallocated adjustment', 20),
    ('DOCUMENT_REF_TYPE', '21', 'Creditor unallocated adjustment', 21), ('DOCUMENT_REF_TYPE', '22', 'Sales order', 22),
    ('DOCUMENT_REF_TYPE', '23', 'Sales order transfer', 23), ('DOCUMENT_REF_TYPE', '24', 'Purchase order received', 24),
    ('DOCUMENT_REF_TYPE', '25', 'Purchase order transfer', 25), ('DOCUMENT_REF_TYPE', '26', 'Stock adjustment', 26),
    ('DOCUMENT_REF_TYPE', '27', 'Stocktake', 27), ('DOCUMENT_REF_TYPE', '28', 'Stock movement', 28),
    ('DOCUMENT_REF_TYPE', '29', 'Stock revaluation', 29), ('DOCUMENT_REF_TYPE', '30', 'Purchase order invoiced', 30),
    ('DOCUMENT_REF_TYPE', '31', 'Bank deposit', 31)
GO
-- DWZ_INPUT_DATASOURCE_TYPE (enumDWZInputDataSourceType): clsDWZ_Form by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DWZ_INPUT_DATASOURCE_TYPE', 'SQLVIEW', 'SQL view', 1),
    ('DWZ_INPUT_DATASOURCE_TYPE', 'SQLSTOREDPROCEDURE', 'SQL stored procedure', 2),
    ('DWZ_INPUT_DATASOURCE_TYPE', 'DEVEXPRESSQUERYBUILDER', 'Dev express query builder', 3),
    ('DWZ_INPUT_DATASOURCE_TYPE', 'DWZBUILDER', 'DWZ builder', 10), ('DWZ_INPUT_DATASOURCE_TYPE', 'DWZREPORT', 'DWZ report', 11)
GO
-- EXPORT_MAILING_TYPE (EnumEmailAndExportType): clsEmailAndExportTypeVar, clsCNPreDelivery and clsPreDeliveryConfirmation by NumField1 (each type's settings stay the site's).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EXPORT_MAILING_TYPE', 'INVOICE', 'Invoice', 1),
    ('EXPORT_MAILING_TYPE', 'CREDITNOTES', 'Credit notes', 2), ('EXPORT_MAILING_TYPE', 'DEBTORSTATEMENT', 'Debtor statement', 3),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_FORDEPOT', 'Consignment for depot', 4),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_FORWEBUSER', 'Consignment for web user', 5), ('EXPORT_MAILING_TYPE', 'SERVICEINVOICE', 'Service invoice', 6),
    ('EXPORT_MAILING_TYPE', 'PURCHASEORDER', 'Purchase order', 7), ('EXPORT_MAILING_TYPE', 'PURCHASEFORECAST', 'Purchase forecast', 8),
    ('EXPORT_MAILING_TYPE', 'PURCHASECREDIT', 'Purchase credit', 9), ('EXPORT_MAILING_TYPE', 'REMITTANCE', 'Remittance', 10),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_FORWEBUSER_CONNOTECHANGED', 'Consignment for web user connote changed', 11),
    ('EXPORT_MAILING_TYPE', 'PALLETLOAD', 'Pallet load', 12), ('EXPORT_MAILING_TYPE', 'CRM_NOTES', 'CRM notes', 13),
    ('EXPORT_MAILING_TYPE', 'CREDITORINVOICE', 'Creditor invoice', 14), ('EXPORT_MAILING_TYPE', 'SUBCONTRACTORPAYMENT', 'Subcontractor payment', 15),
    ('EXPORT_MAILING_TYPE', 'CUSTOMERORDER', 'Customer order', 16), ('EXPORT_MAILING_TYPE', 'SUPPORTNOTE_NEWENTRY', 'Support note new entry', 17),
    ('EXPORT_MAILING_TYPE', 'SUPPORTNOTE_OVERDUE', 'Support note overdue', 18),
    ('EXPORT_MAILING_TYPE', 'SUPPORTNOTE_CLOSED', 'Support note closed', 19),
    ('EXPORT_MAILING_TYPE', 'CUSTOMERORDERCANCELLED', 'Customer order cancelled', 20),
    ('EXPORT_MAILING_TYPE', 'SERVICECREDITNOTE', 'Service credit note', 21), ('EXPORT_MAILING_TYPE', 'DATAWIZARDREPORT', 'Data wizard report', 22),
    ('EXPORT_MAILING_TYPE', 'DATAWIZARDFORM', 'Data wizard form', 23),
    ('EXPORT_MAILING_TYPE', 'PREDELIVERYCONFIRMATION', 'Pre delivery confirmation', 24),
    ('EXPORT_MAILING_TYPE', 'CUSTOMERORDERIMPORTEXCEPTIONS', 'Customer order import exceptions', 25),
    ('EXPORT_MAILING_TYPE', 'SALESORDERQUOTE', 'Sales order quote', 26),
    ('EXPORT_MAILING_TYPE', 'PROFORMAINVOICE_SALESQUOTE', 'Pro forma invoice sales quote', 27),
    ('EXPORT_MAILING_TYPE', 'PROFORMAINVOICE_SALESORDER', 'Pro forma invoice sales order', 28),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_POD', 'Consignment POD', 29),
    ('EXPORT_MAILING_TYPE', 'REJECTEDCUSTOMERORDER', 'Rejected customer order', 30),
    ('EXPORT_MAILING_TYPE', 'PICKUPNOTIFICATION', 'Pickup notification', 31), ('EXPORT_MAILING_TYPE', 'STOCKORDER', 'Stock order', 32),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_FORDEBTOR', 'Consignment for debtor', 33),
    ('EXPORT_MAILING_TYPE', 'CONSIGNPREDELIVERY', 'Consign pre delivery', 34),
    ('EXPORT_MAILING_TYPE', 'MANIFESTNONSCANNEDCONSIGNMENTALERT', 'Manifest non scanned consignment alert', 35),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_AUDITLOG', 'Consignment audit log', 36),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_INTRANSIT_ALERT', 'Consignment in transit alert', 37),
    ('EXPORT_MAILING_TYPE', 'DOCUMENT_TEMPLATE', 'Document template', 38),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_PICKUP_INTRANSIT_ALERT', 'Consignment pickup in transit alert', 39),
    ('EXPORT_MAILING_TYPE', 'CONSIGNINVOICECUSTSUMMARY', 'Consign invoice cust summary', 40),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_CREATED_ALERT', 'Consignment created alert', 41),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_PICKUPSDELIVERIESSTARTED_ALERT', 'Consignment pickups deliveries started alert', 42),
    ('EXPORT_MAILING_TYPE', 'CONSIGNMENT_NEXTJOB_ALERT', 'Consignment next job alert', 43),
    ('EXPORT_MAILING_TYPE', 'CREDITORPAYMENTHOLD', 'Creditor payment hold', 9020)
GO
-- FATIGUE_REASON (eFatigueReason): clsFatigueReasonVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FATIGUE_REASON', 'OVERMAXWORKHOURS', 'Over max work hours', 1),
    ('FATIGUE_REASON', 'FIRSTRESTTOOLATE', 'First rest too late', 2), ('FATIGUE_REASON', 'LESSTHANMINREST', 'Less than min rest', 3),
    ('FATIGUE_REASON', 'NOTENOUGHRESTBLOCKS', 'Not enough rest blocks', 4), ('FATIGUE_REASON', 'OVERMAXLONGHOURS', 'Over max long hours', 5),
    ('FATIGUE_REASON', 'NOTCONSECUTIVE', 'Not consecutive', 6)
GO
-- FATIGUE_SCHEME (eFatigueScheme): clsFatigueProcessor by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FATIGUE_SCHEME', 'STD', 'STD', 1), ('FATIGUE_SCHEME', 'BFM', 'BFM', 2)
GO
-- ICS_FIELD (eICSField): clsBatchCardLabelPrint and clsStockOrderReceiptLabels by NumField1, clsGS1Barcode by Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('ICS_FIELD', 'PRODUCTCODE', 'Product code', 1, '1'),
    ('ICS_FIELD', 'SERIALBATCH', 'Serial batch', 2, '2'), ('ICS_FIELD', 'USEBYDATE', 'Use by date', 3, '3'),
    ('ICS_FIELD', 'PALLETBARCODE', 'Pallet barcode', 4, '4'), ('ICS_FIELD', 'PRODUCTBARCODE', 'Product barcode', 5, '5'),
    ('ICS_FIELD', 'QTY', 'Qty', 6, '6'), ('ICS_FIELD', 'MFGDATE', 'Mfg date', 7, '7')
GO
-- ICS_FORMS_TYPE (enumICSFormsType): clsDWZ_Common and clsICSForms by NumField1, the audit log mail by Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('ICS_FORMS_TYPE', 'CUSTOMISEDBYCLIENT', 'Customised by client', 1, '1'),
    ('ICS_FORMS_TYPE', 'EXPORT', 'Export', 2, '2'), ('ICS_FORMS_TYPE', 'ICSDEFAULT', 'ICS default', 10, '10'),
    ('ICS_FORMS_TYPE', 'ICSCLIENTSPECIFIC', 'ICS client specific', 11, '11')
GO
-- INTERVAL (EnumIntervalType): clsIntervalVar, clsProduct, clsStockSnapshot and clsMFGJobProcess by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERVAL', 'DAY', 'Day', 1), ('INTERVAL', 'WEEK', 'Week', 2),
    ('INTERVAL', 'MONTH', 'Month', 3), ('INTERVAL', 'YEAR', 'Year', 4)
GO
-- INVOICE_RECORD_TYPE (eInvoiceRecordType): clsWMS_Variables, clsWELNEVIKRegister and the invoice classes by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RECORD_TYPE', 'INVOICE', 'Invoice', 1),
    ('INVOICE_RECORD_TYPE', 'CREDITNOTES', 'Credit notes', 2), ('INVOICE_RECORD_TYPE', 'QUOTE', 'Quote', 3),
    ('INVOICE_RECORD_TYPE', 'SERVICEINVOICE', 'Service invoice', 4), ('INVOICE_RECORD_TYPE', 'SERVICECREDITNOTE', 'Service credit note', 5),
    ('INVOICE_RECORD_TYPE', 'WMS_INVENTORY', 'WMS inventory', 6), ('INVOICE_RECORD_TYPE', 'WMS_CHARGES', 'WMS charges', 7)
GO
-- MANIFEST_STATUS (e_ManifestStatus): clsAutoManifest, clsGPSConsignment, clsTripPlan and clsTMS_Manifest by NumField1 and Value, clsSalesOrder by Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('MANIFEST_STATUS', '-1', 'Cancelled', -1, '-1'),
    ('MANIFEST_STATUS', '0', 'Proposed', 0, '0'), ('MANIFEST_STATUS', '1', 'In transit', 1, '1'), ('MANIFEST_STATUS', '2', 'Arrived', 2, '2'),
    ('MANIFEST_STATUS', '3', 'Completed', 3, '3'), ('MANIFEST_STATUS', '4', 'Runsheet', 4, '4'), ('MANIFEST_STATUS', '5', 'Confirmed', 5, '5'),
    ('MANIFEST_STATUS', '6', 'Unloaded', 6, '6'), ('MANIFEST_STATUS', '7', 'Closed', 7, '7'), ('MANIFEST_STATUS', '8', 'For review', 8, '8')
GO
-- MFG_JOB_STATUS (MFG_JOB_STATUS): clsMFGJobProcess, clsMFG_CostUpdate and clsMFGJob by NumField1 and Value (ICS_Enums.MFG_JOB_STATUS).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('MFG_JOB_STATUS', 'CANCELLED', 'Cancelled', -1, '-1'),
    ('MFG_JOB_STATUS', 'ISSUED', 'Issued', 1, '1'), ('MFG_JOB_STATUS', 'ON_JOB', 'On job', 2, '2'),
    ('MFG_JOB_STATUS', 'SCHEDULED', 'Scheduled', 3, '3'), ('MFG_JOB_STATUS', 'PART_ALLOCATED', 'Part allocated', 4, '4'),
    ('MFG_JOB_STATUS', 'STARTED', 'Started', 5, '5'), ('MFG_JOB_STATUS', 'CLOSED', 'Closed', 6, '6'),
    ('MFG_JOB_STATUS', 'FORECAST', 'Forecast', 7, '7'), ('MFG_JOB_STATUS', 'PARTIALCOMPLETION', 'Partial completion', 8, '8'),
    ('MFG_JOB_STATUS', 'UPDATED', 'Updated', 9, '9')
GO
-- ODOMETER_READ_TYPE (eOdomReadingType): clsOdometer, clsOdometerReading, clsFleet and clsFuelTransaction by NumField1; 4 is the manifest reading clsOdometerReading looks up.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', 'OTHER', 'Other', 3),
    ('ODOMETER_READ_TYPE', 'ODOMETERINSTALL', 'Odometer install', 11), ('ODOMETER_READ_TYPE', 'ODOMETERRETIRE', 'Odometer retire', 12),
    ('ODOMETER_READ_TYPE', 'MANIFEST', 'Manifest', 4)
GO
-- OFFSITE_TYPE (eOffsiteType): clsConsignmentLine by Value, clsCNItemLine's SQL by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('OFFSITE_TYPE', 'FREIGHTEXIT', 'Freight exit', 1, '1')
GO
-- PALLET_LOAD_STATUS (no enum): clsPalletLoad by NumField1 (1 open, 2 despatched; no enum).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PALLET_LOAD_STATUS', 'OPEN', 'Open', 1),
    ('PALLET_LOAD_STATUS', 'DESPATCHED', 'Despatched', 2)
GO
-- PALLET_TRACK_REFERENCE_TYPE (ePalletTrackingReferenceType): clsPalletTracking by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PALLET_TRACK_REFERENCE_TYPE', 'PURCHASEORDER', 'Purchase order', 1),
    ('PALLET_TRACK_REFERENCE_TYPE', 'SALESORDER', 'Sales order', 2)
GO
-- PREDELIVERY_CONFIRM_RESULT (enumResult): clsPreDeliveryConfirmation and clsCNPreDelivery(Line) by NumField1 (clsPreDeliveryConfirmation.enumResult).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', 'UNKNOWN', 'Unknown', 0),
    ('PREDELIVERY_CONFIRM_RESULT', 'DATECONFIRMED', 'Date confirmed', 1),
    ('PREDELIVERY_CONFIRM_RESULT', 'EXPECTINGRETURNCALL', 'Expecting return call', 2),
    ('PREDELIVERY_CONFIRM_RESULT', 'MESSAGELEFT', 'Message left', 3), ('PREDELIVERY_CONFIRM_RESULT', 'CALLAGAINTODAY', 'Call again today', 4),
    ('PREDELIVERY_CONFIRM_RESULT', 'CALLAGAINTOMORROW', 'Call again tomorrow', 5),
    ('PREDELIVERY_CONFIRM_RESULT', 'CALLAGAINNEXTWEEK', 'Call again next week', 6),
    ('PREDELIVERY_CONFIRM_RESULT', 'DONOTDELIVER', 'Do not deliver', 9),
    ('PREDELIVERY_CONFIRM_RESULT', 'DETAILSSENTBYEMAIL', 'Details sent by email', 10),
    ('PREDELIVERY_CONFIRM_RESULT', 'DETAILSSENTBYSMS', 'Details sent by SMS', 11), ('PREDELIVERY_CONFIRM_RESULT', 'UNREACHABLE', 'Unreachable', 99)
GO
-- RECORD_LOCK_TYPE (eRecordLockType): clsRecordLock and each locking class by NumField1, clsPurchaseOrder and clsConsolidatedConsignmentFunction by Code; the numbers the files name without a member follow.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '1', 'Consignment', 1),
    ('RECORD_LOCK_TYPE', '7', 'Manifest', 7), ('RECORD_LOCK_TYPE', '33', 'Customer order', 33), ('RECORD_LOCK_TYPE', '40', 'Creditor invoice', 40),
    ('RECORD_LOCK_TYPE', '87', 'Purchase order', 87), ('RECORD_LOCK_TYPE', '91', 'Sales order', 91),
    ('RECORD_LOCK_TYPE', '94', 'Manufacturing job', 94), ('RECORD_LOCK_TYPE', '95', 'Work centre edit', 95),
    ('RECORD_LOCK_TYPE', '105', 'FML batch card', 105), ('RECORD_LOCK_TYPE', '155', 'FML master batch', 155),
    ('RECORD_LOCK_TYPE', '177', 'Work centre busy scheduling', 177), ('RECORD_LOCK_TYPE', '189', 'Lock type time card', 189),
    ('RECORD_LOCK_TYPE', '199', 'Movement order', 199), ('RECORD_LOCK_TYPE', '231', 'Data wizard report', 231),
    ('RECORD_LOCK_TYPE', '232', 'Bulk pick slip creation', 232), ('RECORD_LOCK_TYPE', '233', 'Fleet', 233),
    ('RECORD_LOCK_TYPE', '235', 'Batch pick job', 235), ('RECORD_LOCK_TYPE', '236', 'Creditor', 236),
    ('RECORD_LOCK_TYPE', '241', 'Re allocate reserved stock', 241), ('RECORD_LOCK_TYPE', '243', 'CRM', 243),
    ('RECORD_LOCK_TYPE', '31', 'Debtor journal', 31), ('RECORD_LOCK_TYPE', '38', 'Invoice', 38), ('RECORD_LOCK_TYPE', '39', 'Credit note', 39),
    ('RECORD_LOCK_TYPE', '41', 'Creditor adjustment note', 41), ('RECORD_LOCK_TYPE', '59', 'Stock order', 59),
    ('RECORD_LOCK_TYPE', '71', 'Debtor initial load', 71), ('RECORD_LOCK_TYPE', '109', 'Prompt payment', 109),
    ('RECORD_LOCK_TYPE', '142', 'Put away', 142), ('RECORD_LOCK_TYPE', '153', 'Work centre day', 153),
    ('RECORD_LOCK_TYPE', '161', 'Creditor service invoice', 161), ('RECORD_LOCK_TYPE', '164', 'Stocktake', 164),
    ('RECORD_LOCK_TYPE', '169', 'Bank reconciliation', 169), ('RECORD_LOCK_TYPE', '174', 'Purchase credit', 174),
    ('RECORD_LOCK_TYPE', '185', 'Pallet load', 185), ('RECORD_LOCK_TYPE', '202', 'WMS consol charge', 202),
    ('RECORD_LOCK_TYPE', '215', 'Creditor service adjustment note', 215)
GO
-- REPAIRS_ITEM_STATUS (no enum): clsTMS_ItemForAttention by NumField1 (0 entered, 1 completed; no enum).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('REPAIRS_ITEM_STATUS', 'ENTERED', 'Entered', 0),
    ('REPAIRS_ITEM_STATUS', 'COMPLETED', 'Completed', 1)
GO
-- ROUTE_CODE_LINE_TYPE (RouteTypeEnum): clsRouteTypeVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ROUTE_CODE_LINE_TYPE', 'DEPOT', 'Depot', 1),
    ('ROUTE_CODE_LINE_TYPE', 'AREA', 'Area', 2), ('ROUTE_CODE_LINE_TYPE', 'WAYPOINT', 'Way point', 3)
GO
-- ROUTING_OPERATION_TYPE (eRoutingOperationType): clsRoutingOperation, clsRoutingOperationTypeVar and clsMFGJob by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ROUTING_OPERATION_TYPE', 'PRODUCT', 'Product', 1),
    ('ROUTING_OPERATION_TYPE', 'STANDARDCOMMENT', 'Standard comment', 2), ('ROUTING_OPERATION_TYPE', 'FREECOMMENT', 'Free comment', 3)
GO
-- SALES_ORDER_PHYSICAL_STATUS (eSalesOrdPhysicalStatus): clsPalletLoad, clsStockForecast and the sales order classes by NumField1 and Value, clsSalesOrder_Template by Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '1', 'Entered', 1, '1'),
    ('SALES_ORDER_PHYSICAL_STATUS', '2', 'Confirmed', 2, '2'), ('SALES_ORDER_PHYSICAL_STATUS', '3', 'Pick job generated', 3, '3'),
    ('SALES_ORDER_PHYSICAL_STATUS', '4', 'Part picked', 4, '4'), ('SALES_ORDER_PHYSICAL_STATUS', '5', 'Picked', 5, '5'),
    ('SALES_ORDER_PHYSICAL_STATUS', '6', 'Despatched', 6, '6'), ('SALES_ORDER_PHYSICAL_STATUS', '7', 'Delivered', 7, '7'),
    ('SALES_ORDER_PHYSICAL_STATUS', '8', 'Cancelled', 8, '8'), ('SALES_ORDER_PHYSICAL_STATUS', '9', 'Forecast', 9, '9'),
    ('SALES_ORDER_PHYSICAL_STATUS', '10', 'In transit', 10, '10'), ('SALES_ORDER_PHYSICAL_STATUS', '11', 'On order', 11, '11'),
    ('SALES_ORDER_PHYSICAL_STATUS', '12', 'Order sent', 12, '12'), ('SALES_ORDER_PHYSICAL_STATUS', '13', 'Dispatched', 13, '13'),
    ('SALES_ORDER_PHYSICAL_STATUS', '14', 'Dispatched partial return to stock', 14, '14'),
    ('SALES_ORDER_PHYSICAL_STATUS', '15', 'Dispatched returned to stock', 15, '15'), ('SALES_ORDER_PHYSICAL_STATUS', '16', 'Out despatch', 16, '16'),
    ('SALES_ORDER_PHYSICAL_STATUS', '17', 'Short despatch', 17, '17'), ('SALES_ORDER_PHYSICAL_STATUS', '18', 'Over despatch', 18, '18'),
    ('SALES_ORDER_PHYSICAL_STATUS', '19', 'Invoiced', 19, '19'), ('SALES_ORDER_PHYSICAL_STATUS', '20', 'Statemented', 20, '20'),
    ('SALES_ORDER_PHYSICAL_STATUS', '21', 'Action', 21, '21'), ('SALES_ORDER_PHYSICAL_STATUS', '22', 'Complete', 22, '22')
GO
-- SERVICE_CHARGE_STATUS (e_ServiceChargeStatus): clsWMS_Variables by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SERVICE_CHARGE_STATUS', 'ENTERED', 'Entered', 1),
    ('SERVICE_CHARGE_STATUS', 'PRICED', 'Priced', 2), ('SERVICE_CHARGE_STATUS', 'READYTOINVOICE', 'Ready to invoice', 3),
    ('SERVICE_CHARGE_STATUS', 'PREINVOICE', 'Pre invoice', 4), ('SERVICE_CHARGE_STATUS', 'INVOICED', 'Invoiced', 5),
    ('SERVICE_CHARGE_STATUS', 'CANCELLED', 'Cancelled', 6), ('SERVICE_CHARGE_STATUS', 'PROCESSED', 'Processed', 7),
    ('SERVICE_CHARGE_STATUS', 'NONINVOICEABLE', 'Non invoiceable', 8)
GO
-- SERVICE_CREDIT_STATUS (e_ServiceCreditStatus): clsWMS_Variables by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SERVICE_CREDIT_STATUS', 'ENTERED', 'Entered', 1),
    ('SERVICE_CREDIT_STATUS', 'PRICED', 'Priced', 2), ('SERVICE_CREDIT_STATUS', 'READYTOINVOICE', 'Ready to invoice', 3),
    ('SERVICE_CREDIT_STATUS', 'PREINVOICE', 'Pre invoice', 4), ('SERVICE_CREDIT_STATUS', 'INVOICED', 'Invoiced', 5),
    ('SERVICE_CREDIT_STATUS', 'CANCELLED', 'Cancelled', 6), ('SERVICE_CREDIT_STATUS', 'PROCESSED', 'Processed', 7),
    ('SERVICE_CREDIT_STATUS', 'NONINVOICEABLE', 'Non invoiceable', 8)
GO
-- STOCKTAKE_STATUS (eStocktakeStatus): clsStocktake and clsStocktakeLine by NumField1, clsPurchaseOrderLine by Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('STOCKTAKE_STATUS', 'GENERATED', 'Generated', 1, '1'),
    ('STOCKTAKE_STATUS', 'COUNTSHEETPRINTED', 'Count sheet printed', 2, '2'), ('STOCKTAKE_STATUS', 'COUNTCOMPLETED', 'Count completed', 3, '3'),
    ('STOCKTAKE_STATUS', 'ENTRYCOMPLETED', 'Entry completed', 4, '4'), ('STOCKTAKE_STATUS', 'UPDATED', 'Updated', 5, '5'),
    ('STOCKTAKE_STATUS', 'CANCELLED', 'Cancelled', 6, '6'), ('STOCKTAKE_STATUS', 'CREATEDTRANSCANCELLED', 'Created trans cancelled', 7, '7')
GO
-- STORAGE_CALC_TYPE (eStorageCalcType): clsStockSnapshot and clsWMS_InvoicePrint by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STORAGE_CALC_TYPE', 'VIRTUALPALLETBYPRODUCTBIN', 'Virtual pallet by product bin', 1),
    ('STORAGE_CALC_TYPE', 'BINCLASS', 'Bin class', 2), ('STORAGE_CALC_TYPE', 'ACTUALPALLETS', 'Actual pallets', 3),
    ('STORAGE_CALC_TYPE', 'CUBIC', 'Cubic', 4)
GO
-- SUBCONTRACTOR_PAYMENT_STATUS (eSubcontractorPaymentStatus): clsSubcontractorPaymentStatusVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCONTRACTOR_PAYMENT_STATUS', 'ENTERED', 'Entered', 1),
    ('SUBCONTRACTOR_PAYMENT_STATUS', 'CANCELLED', 'Cancelled', 2)
GO
-- SUBCONTRACTOR_WORKING_TYPE (eSubcontractorWorkingType): clsSubcontractorVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCONTRACTOR_WORKING_TYPE', 'PICKUP', 'Pickup', 1),
    ('SUBCONTRACTOR_WORKING_TYPE', 'DELIVERY', 'Delivery', 2)
GO
-- TRACEABLE_WHEN (eTraceableWhen): clsProductTraceability by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACEABLE_WHEN', 'INONLY', 'In only', 1),
    ('TRACEABLE_WHEN', 'OUTONLY', 'Out only', 2), ('TRACEABLE_WHEN', 'INANDOUT', 'In and out', 3), ('TRACEABLE_WHEN', 'DESPATCH', 'Despatch', 4),
    ('TRACEABLE_WHEN', 'MOBILESCANIN', 'Mobile scan in', 5), ('TRACEABLE_WHEN', 'MOBILESCANOUT', 'Mobile scan out', 6)
GO
-- TRACKING_LOCATION (e_LocationReferenceType): clsConsignmentLine, clsCNItemLine, clsStockOrder, clsConsignmentPlanning and clsTMS_Manifest by Value and NumField1, clsSalesOrder by Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('TRACKING_LOCATION', '1', 'Pickup', 1, '1'),
    ('TRACKING_LOCATION', '2', 'Destination', 2, '2'), ('TRACKING_LOCATION', '3', 'Warehouse depot', 3, '3'),
    ('TRACKING_LOCATION', '4', 'Manifest', 4, '4'), ('TRACKING_LOCATION', '5', 'On forwarding', 5, '5'),
    ('TRACKING_LOCATION', '6', 'Entered', 6, '6'), ('TRACKING_LOCATION', '7', 'Container pickup point', 7, '7'),
    ('TRACKING_LOCATION', '8', 'Container return point', 8, '8'), ('TRACKING_LOCATION', '9', 'Arrival bay', 9, '9'),
    ('TRACKING_LOCATION', '10', 'Off site', 10, '10')
GO
-- TRACKING_STATUS (e_TrackingStatus): clsTrackingParams, clsManifestLine, clsAutoManifest, clsConsignmentPlanning and clsTMS_Manifest by NumField1 and Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('TRACKING_STATUS', 'PICKUP', 'Pickup', 1, '1'),
    ('TRACKING_STATUS', 'PROPOSED', 'Proposed', 2, '2'), ('TRACKING_STATUS', 'READY', 'Ready', 3, '3'),
    ('TRACKING_STATUS', 'NOTIFIED', 'Notified', 4, '4'), ('TRACKING_STATUS', 'ACTIVE', 'Active', 5, '5'),
    ('TRACKING_STATUS', 'DELIVERED', 'Delivered', 6, '6'), ('TRACKING_STATUS', 'COMPLETED', 'Completed', 7, '7'),
    ('TRACKING_STATUS', 'CONFIRMED', 'Confirmed', 8, '8'), ('TRACKING_STATUS', 'POD_REQUIRED', 'POD required', 9, '9'),
    ('TRACKING_STATUS', 'NOTDELIVERED', 'Not delivered', 10, '10'), ('TRACKING_STATUS', 'SCHEDULED', 'Scheduled', 11, '11'),
    ('TRACKING_STATUS', 'UNABLETOPICKUP', 'Unable to pickup', 12, '12'), ('TRACKING_STATUS', 'RETURNING', 'Returning', 13, '13'),
    ('TRACKING_STATUS', 'PICKEDUP', 'Picked up', 14, '14'), ('TRACKING_STATUS', 'PICKUPINPROGRESS', 'Pickup in progress', 15, '15'),
    ('TRACKING_STATUS', 'PICKUPEMPTY', 'Pickup empty', 16, '16'), ('TRACKING_STATUS', 'PICKUPEMPTYINPROGRESS', 'Pickup empty in progress', 17, '17'),
    ('TRACKING_STATUS', 'PICKEDUPEMPTY', 'Picked up empty', 18, '18'), ('TRACKING_STATUS', 'SUPPLYEMPTY', 'Supply empty', 19, '19'),
    ('TRACKING_STATUS', 'RETURNEMPTY', 'Return empty', 20, '20'), ('TRACKING_STATUS', 'COLLECTEMPTY', 'Collect empty', 21, '21'),
    ('TRACKING_STATUS', 'COLLECTEMPTYINPROGRESS', 'Collect empty in progress', 22, '22'),
    ('TRACKING_STATUS', 'COLLECTEDEMPTY', 'Collected empty', 23, '23'), ('TRACKING_STATUS', 'EMPTYINTRANSIT', 'Empty in transit', 24, '24'),
    ('TRACKING_STATUS', 'DELETED', 'Deleted', 25, '25'), ('TRACKING_STATUS', 'LOADED', 'Loaded', 26, '26'),
    ('TRACKING_STATUS', 'CANCELLED', 'Cancelled', 27, '27'), ('TRACKING_STATUS', 'SCAN_ON_TO_CLOSE_DEPOT', 'Scan on to close depot', 28, '28'),
    ('TRACKING_STATUS', 'ONMANIFESTRETURNING', 'On manifest returning', 29, '29'),
    ('TRACKING_STATUS', 'ONMANIFESTNDEL', 'On manifest not delivered', 30, '30'),
    ('TRACKING_STATUS', 'ONMANIFESTUTP', 'On manifest unable to pickup', 31, '31'), ('TRACKING_STATUS', 'TRACKING', 'Tracking', 32, '32'),
    ('TRACKING_STATUS', 'ATPICKUP', 'At pickup', 33, '33'), ('TRACKING_STATUS', 'ATDELIVERY', 'At delivery', 34, '34')
GO
-- TRIP_PLAN_BREAK_TYPE (eTripPlanBreakType): clsTripPlanBreakTypeVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRIP_PLAN_BREAK_TYPE', 'JOURNEYSTART', 'Journey start', 1),
    ('TRIP_PLAN_BREAK_TYPE', 'REST', 'Rest', 2), ('TRIP_PLAN_BREAK_TYPE', 'NIGHTREST', 'Night rest', 3),
    ('TRIP_PLAN_BREAK_TYPE', 'DESTINATION', 'Destination', 4), ('TRIP_PLAN_BREAK_TYPE', 'STATIONARYREST', 'Stationary rest', 5),
    ('TRIP_PLAN_BREAK_TYPE', 'RESTDAY', 'Rest day', 6)
GO
-- TRIP_PLAN_STATUS (eTripPlanStatus): clsTripPlanStatusVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRIP_PLAN_STATUS', 'CANCELLED', 'Cancelled', -1),
    ('TRIP_PLAN_STATUS', 'PROPOSED', 'Proposed', 1), ('TRIP_PLAN_STATUS', 'INTRANSIT', 'In transit', 2),
    ('TRIP_PLAN_STATUS', 'COMPLETED', 'Completed', 3), ('TRIP_PLAN_STATUS', 'FINALISED', 'Finalised', 4)
GO
-- UOM_TYPE (eUOMType): clsUnitOfMeasure(_Cached), clsStockSnapshot and clsPackageNumber by NumField1, clsStockOrder by Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('UOM_TYPE', 'PALLET', 'Pallet', 1, '1'),
    ('UOM_TYPE', 'KILOGRAM', 'Kilogram', 2, '2'), ('UOM_TYPE', 'LITRES', 'Litres', 3, '3'), ('UOM_TYPE', 'CUBIC', 'Cubic', 4, '4'),
    ('UOM_TYPE', 'GRAM', 'Gram', 5, '5'), ('UOM_TYPE', 'MILLIGRAM', 'Milligram', 6, '6'), ('UOM_TYPE', 'KILOJOULE', 'Kilo joule', 7, '7'),
    ('UOM_TYPE', 'METRES', 'Metres', 8, '8'), ('UOM_TYPE', 'SQUAREMETRES', 'Square metres', 9, '9'),
    ('UOM_TYPE', 'PALLETSPACES', 'Pallet spaces', 10, '10'), ('UOM_TYPE', 'HALFPALLET', 'Half pallet', 11, '11'),
    ('UOM_TYPE', 'LINE', 'Line', 12, '12'), ('UOM_TYPE', 'COUNT', 'Count', 13, '13'), ('UOM_TYPE', 'KILOLITRES', 'Kilolitres', 14, '14'),
    ('UOM_TYPE', 'TONNE', 'Tonne', 15, '15'), ('UOM_TYPE', 'BASE', 'Base', 16, '16'), ('UOM_TYPE', 'SHIPMENT', 'Shipment', 17, '17')
GO
-- VEHICLE_STATUS (eFleetStatus): clsVehicleStatusVar and clsFleet by NumField1, clsTMS_Manifest by Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value]) VALUES ('VEHICLE_STATUS', 'PURCHASE', 'Purchase', 0, '0'),
    ('VEHICLE_STATUS', 'AVAILABLE', 'Available', 1, '1'), ('VEHICLE_STATUS', 'RESERVED', 'Reserved', 2, '2'),
    ('VEHICLE_STATUS', 'UNAVAILABLE', 'Unavailable', 3, '3'), ('VEHICLE_STATUS', 'REPAIR', 'Repair', 4, '4'),
    ('VEHICLE_STATUS', 'STOLEN', 'Stolen', 6, '6'), ('VEHICLE_STATUS', 'RETIRED', 'Retired', 8, '8'), ('VEHICLE_STATUS', 'SOLD', 'Sold', 9, '9')
GO
-- WELNEVIK_REGISTER_STATUS (eWELNEVIKRegisterStatus): clsWELNEVIKRegisterStatusVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WELNEVIK_REGISTER_STATUS', 'CREATED', 'Created', 0),
    ('WELNEVIK_REGISTER_STATUS', 'CANCELLED', 'Cancelled', 1)
GO
-- WMS_BIN_LOCATION_TYPE (BinLocationType): clsBinLocationTypeVar (by BinLocationType) and clsServerQueue by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', 'RECEIPT', 'Receipt', 1),
    ('WMS_BIN_LOCATION_TYPE', 'DISPATCH', 'Dispatch', 2), ('WMS_BIN_LOCATION_TYPE', 'STORAGE', 'Storage', 3),
    ('WMS_BIN_LOCATION_TYPE', 'TRANSIT', 'Transit', 4), ('WMS_BIN_LOCATION_TYPE', 'WORKINPROGRESS', 'Work in progress', 5),
    ('WMS_BIN_LOCATION_TYPE', 'CROSSDOCK', 'Cross dock', 6), ('WMS_BIN_LOCATION_TYPE', 'DROPSHIP', 'Drop ship', 7)
GO
-- WORK_DIARY_STATUS (eWorkDiaryStatus): clsWorkDiaryStatusVar by NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WORK_DIARY_STATUS', 'ENTERED', 'Entered', 1),
    ('WORK_DIARY_STATUS', 'FINALISED', 'Finalised', 2)
GO

-- ==== Code lists read by an enum value: finance, orders, services and the shared classes ====
-- ---- One row per member of the enum each list is read by (codes-b): Code and Description from the member,
-- ---- NumField1 and Value its number, and the further field a reader names ----
-- BANK_RECONCILIATION_STATUS (eBankReconciliationStatus): clsBankRecVariables keeps the ID of each status by its NumField1.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('BANK_RECONCILIATION_STATUS', 'CANCELLED', 'Cancelled', -1, '-1', 0),
    ('BANK_RECONCILIATION_STATUS', 'ENTERED', 'Entered', 0, '0', 0),
    ('BANK_RECONCILIATION_STATUS', 'CLOSED', 'Closed', 1, '1', 0),
    ('BANK_RECONCILIATION_STATUS', 'BALANCED', 'Balanced', 2, '2', 0),
    ('BANK_RECONCILIATION_STATUS', 'UNBALANCED', 'Unbalanced', 3, '3', 0)
GO
-- RECONCILIATION_EXTRA_STATUS (eReconciliationExtraStatus): clsBankRecVariables and the bank reconciliation distribution.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('RECONCILIATION_EXTRA_STATUS', 'ENTERED', 'Entered', 1, '1', 0),
    ('RECONCILIATION_EXTRA_STATUS', 'DISTRIBUTED', 'Distributed', 2, '2', 0),
    ('RECONCILIATION_EXTRA_STATUS', 'CANCELLED', 'Cancelled', 3, '3', 0)
GO
-- RECONCILIATION_EXTRA_TYPE (eReconciliationExtraType): clsBankRecVariables.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('RECONCILIATION_EXTRA_TYPE', 'INCOME', 'Income', 1, '1', 0),
    ('RECONCILIATION_EXTRA_TYPE', 'EXPENSE', 'Expense', 2, '2', 0)
GO
-- BAS_PERIOD_STATUS (eBAS_PeriodStatus): clsBAS_Calendar, clsPayroll_BAS; clsBankReconciliation by Value.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('BAS_PERIOD_STATUS', 'OPEN', 'Open', 1, '1', 0),
    ('BAS_PERIOD_STATUS', 'CLOSED', 'Closed', 2, '2', 0)
GO
-- CHEQUE_STATUS (eChequeStatus): clsChequeStatusVar, clsChequeStatus, clsCreditorPayment.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('CHEQUE_STATUS', 'AVAILABLE', 'Available', 1, '1', 0),
    ('CHEQUE_STATUS', 'RESERVED', 'Reserved', 2, '2', 0),
    ('CHEQUE_STATUS', 'USED', 'Used', 3, '3', 0),
    ('CHEQUE_STATUS', 'VOID', 'Void', 4, '4', 0),
    ('CHEQUE_STATUS', 'CANCELLED', 'Cancelled', 5, '5', 0)
GO
-- CREDITOR_TXN_RECORD_TYPE (eCreditorTransactionRecordType): the creditor ledger updates.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('CREDITOR_TXN_RECORD_TYPE', 'INVOICE', 'Invoice', 1, '1', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'JOURNAL', 'Journal', 2, '2', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'PAYMENT', 'Payment', 3, '3', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'CREDIT', 'Credit', 4, '4', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'CREDITORJOURNAL', 'Creditor journal', 5, '5', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'INITIALLOADING', 'Initial loading', 6, '6', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'SERVICEINVOICE', 'Service invoice', 7, '7', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'WITHHOLDINGTAX', 'Withholding tax', 8, '8', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'REVERSEINVOICE', 'Reverse invoice', 9, '9', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'REVERSECREDIT', 'Reverse credit', 10, '10', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'ADJUSTMENTS', 'Adjustments', 11, '11', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'SERVICEADJUSTMENT', 'Service adjustment', 12, '12', 0),
    ('CREDITOR_TXN_RECORD_TYPE', 'REVERSECREDITORJOURNAL', 'Reverse creditor journal', 13, '13', 0)
GO
-- DEBTOR_TXN_RECORD_TYPE (eDebtorTransactionRecordType): the debtor ledger updates.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('DEBTOR_TXN_RECORD_TYPE', 'INVOICE', 'Invoice', 1, '1', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'JOURNAL', 'Journal', 2, '2', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'RECEIPT', 'Receipt', 3, '3', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'CREDIT', 'Credit', 4, '4', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'SETTLEMENT_DISCOUNT', 'Settlement discount', 5, '5', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'DEBTORJOURNAL', 'Debtor journal', 6, '6', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'INITIALLOADING', 'Initial loading', 7, '7', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'WITHHOLDINGTAX', 'Withholding tax', 8, '8', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'REVERSEINVOICEUPDATE', 'Reverse invoice update', 9, '9', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'REVERSECREDITUPDATE', 'Reverse credit update', 10, '10', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'ADJUSTMENT', 'Adjustment', 11, '11', 0),
    ('DEBTOR_TXN_RECORD_TYPE', 'REVERSEDEBTORJOURNAL', 'Reverse debtor journal', 12, '12', 0)
GO
-- DIRECTDEBITREGISTER_STATUS (eDirectDebitRegisterStatus): clsBankReconciliation.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('DIRECTDEBITREGISTER_STATUS', 'CREATED', 'Created', 0, '0', 0),
    ('DIRECTDEBITREGISTER_STATUS', 'CANCELLED', 'Cancelled', 1, '1', 0)
GO
-- GL_PERIOD_STATUS (eGL_Period_Status): the GL calendar and the ledger updates.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('GL_PERIOD_STATUS', 'FUTURE', 'Future', 0, '0', 0),
    ('GL_PERIOD_STATUS', 'OPEN', 'Open', 1, '1', 0),
    ('GL_PERIOD_STATUS', 'CLOSED', 'Closed', 2, '2', 0)
GO
-- GL_ACCOUNT_TYPE (eGLAccountType): clsAccount, clsGLMonthlyMovement.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('GL_ACCOUNT_TYPE', 'BALANCEACCOUNT', 'Balance account', 1, '1', 0),
    ('GL_ACCOUNT_TYPE', 'PROFITANDLOSSACCOUNT', 'Profit and loss account', 2, '2', 0)
GO
-- GST_PAYMENT_METHOD (eGSTPaymentMethod): clsCompanyInfo.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('GST_PAYMENT_METHOD', 'CASH', 'Cash', 1, '1', 0),
    ('GST_PAYMENT_METHOD', 'ACCRUAL', 'Accrual', 2, '2', 0)
GO
-- JOURNAL_REVIEW_PROCESS_STATUS (eJournalReviewProcessStatus): the distributions and journal posting.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'CANCELLED', 'Cancelled', 0, '0', 0),
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'ENTERED', 'Entered', 1, '1', 0),
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'APPROVED', 'Approved', 2, '2', 0),
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'POSTED', 'Posted', 3, '3', 0),
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'IMPORTED', 'Imported', 4, '4', 0),
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'CORRECTED', 'Corrected', 5, '5', 0),
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'CORRECTING', 'Correcting', 6, '6', 0),
    ('JOURNAL_REVIEW_PROCESS_STATUS', 'CORRECTING_POSTED', 'Correcting posted', 7, '7', 0)
GO
-- JOURNAL_TYPE (eJournalType): the distributions, journal posting and printing.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('JOURNAL_TYPE', 'GENERALJOURNAL', 'General journal', 1, '1', 0),
    ('JOURNAL_TYPE', 'GENERALJOURNALREVERSE', 'General journal reverse', 2, '2', 0),
    ('JOURNAL_TYPE', 'REVERSEJOURNAL', 'Reverse journal', 3, '3', 0),
    ('JOURNAL_TYPE', 'DEBTORSINVOICES', 'Debtors invoices', 4, '4', 0),
    ('JOURNAL_TYPE', 'CREDITNOTES', 'Credit notes', 5, '5', 0),
    ('JOURNAL_TYPE', 'DEBTORSJOURNAL', 'Debtors journal', 6, '6', 0),
    ('JOURNAL_TYPE', 'CASHRECEIPT', 'Cash receipt', 7, '7', 0),
    ('JOURNAL_TYPE', 'CASHRECEIPTREVERSE', 'Cash receipt reverse', 8, '8', 0),
    ('JOURNAL_TYPE', 'CREDITORINVOICES', 'Creditor invoices', 9, '9', 0),
    ('JOURNAL_TYPE', 'CREDITORSINVOICEREVERSE', 'Creditors invoice reverse', 10, '10', 0),
    ('JOURNAL_TYPE', 'CREDITORPAYMENTS', 'Creditor payments', 11, '11', 0),
    ('JOURNAL_TYPE', 'CREDITORSPAYMENTREVERSE', 'Creditors payment reverse', 12, '12', 0),
    ('JOURNAL_TYPE', 'CREDITORSJOURNAL', 'Creditors journal', 13, '13', 0),
    ('JOURNAL_TYPE', 'PROMPTPAYMENT', 'Prompt payment', 14, '14', 0),
    ('JOURNAL_TYPE', 'RECONCILIATIONEXTRA', 'Reconciliation extra', 15, '15', 0),
    ('JOURNAL_TYPE', 'TAXJOURNAL', 'Tax journal', 16, '16', 0),
    ('JOURNAL_TYPE', 'PAYROLLJOURNAL', 'Payroll journal', 17, '17', 0),
    ('JOURNAL_TYPE', 'ASSETDEPRECIATION', 'Asset depreciation', 18, '18', 0),
    ('JOURNAL_TYPE', 'MASS_TRANSACTIONS_JOURNAL', 'Mass transactions journal', 19, '19', 0),
    ('JOURNAL_TYPE', 'YEAREND', 'Year end', 20, '20', 0)
GO
-- PAYMENT_TYPE (ePaymentType): clsPaymentTypeVar, clsInvoiceUpdate.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('PAYMENT_TYPE', 'UNSPECIFIED', 'Unspecified', 0, '0', 0),
    ('PAYMENT_TYPE', 'CASH', 'Cash', 1, '1', 0),
    ('PAYMENT_TYPE', 'CHEQUE_MANUAL', 'Cheque manual', 2, '2', 0),
    ('PAYMENT_TYPE', 'CHEQUE_AUTO', 'Cheque auto', 3, '3', 0),
    ('PAYMENT_TYPE', 'CREDITCARD', 'Credit card', 4, '4', 0),
    ('PAYMENT_TYPE', 'EFT_MANUAL', 'EFT manual', 5, '5', 0),
    ('PAYMENT_TYPE', 'EFT_AUTO', 'EFT auto', 6, '6', 0),
    ('PAYMENT_TYPE', 'VOUCHER', 'Voucher', 7, '7', 0),
    ('PAYMENT_TYPE', 'AFTERPAY', 'Afterpay', 8, '8', 0)
GO
-- PAYMENT_STATUS (ePaymentStatus): clsPaymentStatusVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('PAYMENT_STATUS', 'NOTPAID', 'Not paid', 1, '1', 0),
    ('PAYMENT_STATUS', 'PARTIALLY_PAID', 'Partially paid', 2, '2', 0),
    ('PAYMENT_STATUS', 'PAID', 'Paid', 3, '3', 0),
    ('PAYMENT_STATUS', 'CANCELLED', 'Cancelled', 4, '4', 0),
    ('PAYMENT_STATUS', 'CORRECTED', 'Corrected', 5, '5', 0)
GO
-- PROMPT_PAYMENT_STATUS (ePromptPaymentStatus): clsPromptPaymentStatusVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('PROMPT_PAYMENT_STATUS', 'ENTERED', 'Entered', 0, '0', 0),
    ('PROMPT_PAYMENT_STATUS', 'CORRECTED', 'Corrected', 1, '1', 0),
    ('PROMPT_PAYMENT_STATUS', 'CORRECTING', 'Correcting', 2, '2', 0),
    ('PROMPT_PAYMENT_STATUS', 'CANCELLED', 'Cancelled', 3, '3', 0)
GO
-- STOCK_TRANSACTION_TYPE (StockTransType): clsProdWHBatchBinReceipt.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('STOCK_TRANSACTION_TYPE', 'STOCKRECEIPT', 'STOCKRECEIPT', 1, '1', 0),
    ('STOCK_TRANSACTION_TYPE', 'STOCKDESPATCH', 'STOCKDESPATCH', 2, '2', 0),
    ('STOCK_TRANSACTION_TYPE', 'STOCKMOVEMENT', 'STOCKMOVEMENT', 3, '3', 0),
    ('STOCK_TRANSACTION_TYPE', 'RMJOB', 'RMJOB', 4, '4', 0),
    ('STOCK_TRANSACTION_TYPE', 'STOCKADJUST', 'STOCKADJUST', 5, '5', 0),
    ('STOCK_TRANSACTION_TYPE', 'MFGJOBCOMPLETION', 'MFGJOBCOMPLETION', 6, '6', 0),
    ('STOCK_TRANSACTION_TYPE', 'MFGJOBISSUE', 'MFGJOBISSUE', 7, '7', 0),
    ('STOCK_TRANSACTION_TYPE', 'BATCHCARDCOMPLETION', 'BATCHCARDCOMPLETION', 8, '8', 0),
    ('STOCK_TRANSACTION_TYPE', 'BATCHCARDISSUE', 'BATCHCARDISSUE', 9, '9', 0),
    ('STOCK_TRANSACTION_TYPE', 'STOCKTAKE', 'STOCKTAKE', 10, '10', 0),
    ('STOCK_TRANSACTION_TYPE', 'STOCKPICK', 'STOCKPICK', 11, '11', 0),
    ('STOCK_TRANSACTION_TYPE', 'PUTAWAY', 'PUTAWAY', 12, '12', 0),
    ('STOCK_TRANSACTION_TYPE', 'PALLETDESPATCH', 'PALLETDESPATCH', 13, '13', 0),
    ('STOCK_TRANSACTION_TYPE', 'PURCHASECREDIT', 'PURCHASECREDIT', 14, '14', 0),
    ('STOCK_TRANSACTION_TYPE', 'STOCKREGRADE', 'STOCKREGRADE', 15, '15', 0),
    ('STOCK_TRANSACTION_TYPE', 'REMOVESHIPPER', 'REMOVESHIPPER', 16, '16', 0),
    ('STOCK_TRANSACTION_TYPE', 'RETURNSHIPPER', 'RETURNSHIPPER', 17, '17', 0),
    ('STOCK_TRANSACTION_TYPE', 'TYREENTRY', 'TYREENTRY', 18, '18', 0),
    ('STOCK_TRANSACTION_TYPE', 'REVERSEDESPATCH', 'REVERSEDESPATCH', 19, '19', 0),
    ('STOCK_TRANSACTION_TYPE', 'STOCKRETURN', 'STOCKRETURN', 20, '20', 0),
    ('STOCK_TRANSACTION_TYPE', 'KITASSEMBLY', 'KITASSEMBLY', 21, '21', 0),
    ('STOCK_TRANSACTION_TYPE', 'PALLETADJUST', 'PALLETADJUST', 22, '22', 0),
    ('STOCK_TRANSACTION_TYPE', 'PICKINGPROCESS', 'PICKINGPROCESS', 23, '23', 0)
GO
-- WTAX_PAYERTYPE (eWTPayerType): clsWithholdingTaxForm.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('WTAX_PAYERTYPE', 'WITHHELDATSOURCE', 'Withheld at source', 1, '1', 0),
    ('WTAX_PAYERTYPE', 'PAYEVERYTIME', 'Pay every time', 2, '2', 0),
    ('WTAX_PAYERTYPE', 'PAYONETIME', 'Pay one time', 3, '3', 0),
    ('WTAX_PAYERTYPE', 'OTHER', 'Other', 4, '4', 0)
GO
-- WTAX_TYPE (eWTTaxType): clsPrintWTForm.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('WTAX_TYPE', 'LINE1', 'Line1', 1, '1', 0),
    ('WTAX_TYPE', 'LINE2', 'Line2', 2, '2', 0),
    ('WTAX_TYPE', 'LINE3', 'Line3', 3, '3', 0),
    ('WTAX_TYPE', 'LINE4A', 'Line4a', 4, '4', 0),
    ('WTAX_TYPE', 'LINE4B11', 'Line4b11', 5, '5', 0),
    ('WTAX_TYPE', 'LINE4B12', 'Line4b12', 6, '6', 0),
    ('WTAX_TYPE', 'LINE4B13', 'Line4b13', 7, '7', 0),
    ('WTAX_TYPE', 'LINE4B14', 'Line4b14', 8, '8', 0),
    ('WTAX_TYPE', 'LINE4B21', 'Line4b21', 9, '9', 0),
    ('WTAX_TYPE', 'LINE4B22', 'Line4b22', 10, '10', 0),
    ('WTAX_TYPE', 'LINE4B23', 'Line4b23', 11, '11', 0),
    ('WTAX_TYPE', 'LINE4B24', 'Line4b24', 12, '12', 0),
    ('WTAX_TYPE', 'LINE4B25', 'Line4b25', 13, '13', 0),
    ('WTAX_TYPE', 'LINE5', 'Line5', 14, '14', 0),
    ('WTAX_TYPE', 'LINE6', 'Line6', 15, '15', 0)
GO
-- DEBTOR_ACCOUNT_STATUS (EnumDebtorAccountStatus): clsDebtorAccountStatusVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('DEBTOR_ACCOUNT_STATUS', 'OPEN', 'Open', 0, '0', 0),
    ('DEBTOR_ACCOUNT_STATUS', 'CLOSED', 'Closed', 1, '1', 0),
    ('DEBTOR_ACCOUNT_STATUS', 'ONHOLD', 'On hold', 2, '2', 0),
    ('DEBTOR_ACCOUNT_STATUS', 'IN_LEGAL', 'In legal', 3, '3', 0),
    ('DEBTOR_ACCOUNT_STATUS', 'IN_ADMINISTRATION', 'In administration', 4, '4', 0),
    ('DEBTOR_ACCOUNT_STATUS', 'SUPPORTHOLD', 'Support hold', 5, '5', 0)
GO
-- INVOICE_METHOD (eInvoiceMethod): clsInvoiceMethodVar, clsSalesOrder.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('INVOICE_METHOD', 'PRINT', 'Print', 1, '1', 0),
    ('INVOICE_METHOD', 'EDI', 'EDI', 2, '2', 0),
    ('INVOICE_METHOD', 'EMAIL', 'Email', 4, '4', 0),
    ('INVOICE_METHOD', 'EMAIL_PRINT', 'Email print', 8, '8', 0)
GO
-- SALES_ORDER_FINANCIAL_STATUS (eSalesOrdFinancialStatus): the sales order and invoice classes.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('SALES_ORDER_FINANCIAL_STATUS', 'PRICED', 'Priced', 1, '1', 0),
    ('SALES_ORDER_FINANCIAL_STATUS', 'NONINVOICED', 'Non invoiced', 2, '2', 0),
    ('SALES_ORDER_FINANCIAL_STATUS', 'NONINVOICEABLE', 'Non invoiceable', 3, '3', 0),
    ('SALES_ORDER_FINANCIAL_STATUS', 'INVOICED', 'Invoiced', 4, '4', 0),
    ('SALES_ORDER_FINANCIAL_STATUS', 'CANCELLED', 'Cancelled', 5, '5', 0),
    ('SALES_ORDER_FINANCIAL_STATUS', 'OPEN', 'Open', 6, '6', 0),
    ('SALES_ORDER_FINANCIAL_STATUS', 'ACCEPTED', 'Accepted', 7, '7', 0)
GO
-- POS_ATTRIBUTE_REFERENCE (ePOSAttributeReference): the POS classes (by NumField1); cls_POSAttributeBase finds a row by its table name, the Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('POS_ATTRIBUTE_REFERENCE', 'POSGroup', 'POS group', 1, '1', 0),
    ('POS_ATTRIBUTE_REFERENCE', 'POSProduct', 'POS product', 2, '2', 0),
    ('POS_ATTRIBUTE_REFERENCE', 'POSFunction', 'POS function', 3, '3', 0),
    ('POS_ATTRIBUTE_REFERENCE', 'POSLabel', 'POS label', 4, '4', 0),
    ('POS_ATTRIBUTE_REFERENCE', 'POSTextbox', 'POS textbox', 5, '5', 0),
    ('POS_ATTRIBUTE_REFERENCE', 'POSImage', 'POS image', 6, '6', 0),
    ('POS_ATTRIBUTE_REFERENCE', 'POSGrid', 'POS grid', 7, '7', 0),
    ('POS_ATTRIBUTE_REFERENCE', 'POSTreeList', 'POS tree list', 8, '8', 0)
GO
-- PRINT_REQUEST_DOCUMENT_TYPE (EnumPrintRequestDocumentType): clsCustOrderBulkPickSlip.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'NONE', 'None', 0, '0', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'SALESORDERDESPATCH', 'Sales order despatch', 1, '1', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'PALLETLOAD', 'Pallet load', 2, '2', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'CONSIGNMENT', 'Consignment', 3, '3', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'PALLETLABEL', 'Pallet label', 4, '4', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'SALESPICKINGSLIP', 'Sales picking slip', 5, '5', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'CUSTOMERORDER', 'Customer order', 6, '6', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'CONSIGNMENTLABEL', 'Consignment label', 7, '7', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'CUSTOMERORDERDESPATCH', 'Customer order despatch', 8, '8', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'CUSTORDBULKPICKCONSIGNLABELS', 'Cust ord bulk pick consign labels', 9, '9', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'CUSTORDDOCUMENTSTORAGETHIRDPARTYINVOICE', 'Cust ord document storage third party invoice', 10, '10', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'MANIFEST', 'Manifest', 11, '11', 0),
    ('PRINT_REQUEST_DOCUMENT_TYPE', 'CUSTORDERBULKPICKSLIP', 'Cust order bulk pick slip', 12, '12', 0)
GO
-- SALES_PRICE_FIELD (eSalesPriceField): clsSalesPriceFieldVar (Value the field name).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('SALES_PRICE_FIELD', 'ORDERDATE', 'Order date', 1, 'OrderDate', 0)
GO
-- EMAILLOG_STATUS (EnumEmailLogStatus): clsEmailLogHeaderStatusVar, the SMS and mail queues.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('EMAILLOG_STATUS', 'PENDING', 'Pending', 1, '1', 0),
    ('EMAILLOG_STATUS', 'INPROGRESS', 'In progress', 2, '2', 0),
    ('EMAILLOG_STATUS', 'COMPLETE', 'Complete', 3, '3', 0),
    ('EMAILLOG_STATUS', 'FAIL', 'Fail', 4, '4', 0),
    ('EMAILLOG_STATUS', 'INCOMPLETE', 'Incomplete', 5, '5', 0)
GO
-- EMAILLOGDETAIL_STATUS (EnumEmailLogDetailStatus): clsEmailLogLineStatusVar and the mail builders.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('EMAILLOGDETAIL_STATUS', 'SEND_SUCCESSFUL', 'Send successful', 1, '1', 0),
    ('EMAILLOGDETAIL_STATUS', 'RESEND_SUCCESSFUL', 'Resend successful', 2, '2', 0),
    ('EMAILLOGDETAIL_STATUS', 'RESEND_FAIL', 'Resend fail', 3, '3', 0),
    ('EMAILLOGDETAIL_STATUS', 'PENDING', 'Pending', 4, '4', 0),
    ('EMAILLOGDETAIL_STATUS', 'SEND_FAIL', 'Send fail', 5, '5', 0),
    ('EMAILLOGDETAIL_STATUS', 'MANUAL_COMPLETE', 'Manual complete', 6, '6', 0),
    ('EMAILLOGDETAIL_STATUS', 'CREATED', 'Created', 7, '7', 0),
    ('EMAILLOGDETAIL_STATUS', 'WEB_PENDING', 'Web pending', 8, '8', 0),
    ('EMAILLOGDETAIL_STATUS', 'CANCEL', 'Cancel', 9, '9', 0),
    ('EMAILLOGDETAIL_STATUS', 'CREATEEMAILFAILED', 'Create email failed', 10, '10', 0),
    ('EMAILLOGDETAIL_STATUS', 'SCHEDULED', 'Scheduled', 11, '11', 0),
    ('EMAILLOGDETAIL_STATUS', 'DEFAULT_EMAIL', 'Default email', 12, '12', 0)
GO
-- EMAILLOG_RUN_TYPE (EnumEmailLogRunType): clsEmailLogRunTypeVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('EMAILLOG_RUN_TYPE', 'INVOICE', 'Invoice', 1, '1', 0),
    ('EMAILLOG_RUN_TYPE', 'STATEMENT', 'Statement', 2, '2', 0),
    ('EMAILLOG_RUN_TYPE', 'PURCHASEORDER', 'Purchase order', 3, '3', 0),
    ('EMAILLOG_RUN_TYPE', 'CONSIGNMENT', 'Consignment', 4, '4', 0),
    ('EMAILLOG_RUN_TYPE', 'PURCHASEFORECAST', 'Purchase forecast', 5, '5', 0),
    ('EMAILLOG_RUN_TYPE', 'PURCHASECREDIT', 'Purchase credit', 6, '6', 0),
    ('EMAILLOG_RUN_TYPE', 'REMITTANCE', 'Remittance', 7, '7', 0),
    ('EMAILLOG_RUN_TYPE', 'PALLETLOAD', 'Pallet load', 8, '8', 0),
    ('EMAILLOG_RUN_TYPE', 'CRM_NOTES', 'CRM notes', 9, '9', 0),
    ('EMAILLOG_RUN_TYPE', 'CREDITORINVOICE', 'Creditor invoice', 10, '10', 0),
    ('EMAILLOG_RUN_TYPE', 'SUBCONTRACTORPAYMENT', 'Subcontractor payment', 11, '11', 0),
    ('EMAILLOG_RUN_TYPE', 'CUSTOMERORDER', 'Customer order', 12, '12', 0),
    ('EMAILLOG_RUN_TYPE', 'SUPPORTNOTE', 'Support note', 13, '13', 0),
    ('EMAILLOG_RUN_TYPE', 'CUSTOMERORDERCANCELLED', 'Customer order cancelled', 14, '14', 0),
    ('EMAILLOG_RUN_TYPE', 'DATAWIZARD_REPORT', 'Data wizard report', 15, '15', 0),
    ('EMAILLOG_RUN_TYPE', 'DATAWIZARD_FORM', 'Data wizard form', 16, '16', 0),
    ('EMAILLOG_RUN_TYPE', 'PREDELIVERYCONFIRMATION', 'Pre delivery confirmation', 17, '17', 0),
    ('EMAILLOG_RUN_TYPE', 'CUSTOMERORDERIMPORTEXCEPTIONS', 'Customer order import exceptions', 18, '18', 0),
    ('EMAILLOG_RUN_TYPE', 'SALESORDER_QUOTE', 'Sales order quote', 19, '19', 0),
    ('EMAILLOG_RUN_TYPE', 'PROFORMAINVOICE_SALESQUOTE', 'Pro forma invoice sales quote', 20, '20', 0),
    ('EMAILLOG_RUN_TYPE', 'PROFORMAINVOICE_SALESORDER', 'Pro forma invoice sales order', 21, '21', 0),
    ('EMAILLOG_RUN_TYPE', 'CONSIGNMENT_POD', 'Consignment POD', 22, '22', 0),
    ('EMAILLOG_RUN_TYPE', 'PICKUPNOTIFICATION', 'Pickup notification', 23, '23', 0),
    ('EMAILLOG_RUN_TYPE', 'REJECTEDCUSTOMERORDER', 'Rejected customer order', 24, '24', 0),
    ('EMAILLOG_RUN_TYPE', 'STOCKORDER', 'Stock order', 25, '25', 0),
    ('EMAILLOG_RUN_TYPE', 'CONSIGNPREDELIVERY', 'Consign pre delivery', 26, '26', 0),
    ('EMAILLOG_RUN_TYPE', 'MANIFESTCONSIGNMENTNONSCANNEDALERT', 'Manifest consignment non scanned alert', 27, '27', 0),
    ('EMAILLOG_RUN_TYPE', 'CONSIGNMENT_AUDITLOG', 'Consignment audit log', 28, '28', 0),
    ('EMAILLOG_RUN_TYPE', 'CONSIGNMENT_INTRANSIT_ALERT', 'Consignment in transit alert', 29, '29', 0),
    ('EMAILLOG_RUN_TYPE', 'DOCUMENT_TEMPLATE', 'Document template', 30, '30', 0),
    ('EMAILLOG_RUN_TYPE', 'CONSIGNMENT_PICKUP_INTRANSIT_ALERT', 'Consignment pickup in transit alert', 31, '31', 0),
    ('EMAILLOG_RUN_TYPE', 'CONSIGNINVOICECUSTSUMMARY', 'Consign invoice cust summary', 32, '32', 0)
GO
-- EMAILLOGDETAIL_RUN_TYPE (EnumEmailLogDetailRunType): clsEmailLogDetailRunTypeVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('EMAILLOGDETAIL_RUN_TYPE', 'NONE', 'None', 0, '0', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'SALESORDER', 'Sales order', 4, '4', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PURCHASEORDER', 'Purchase order', 5, '5', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'STATEMENT', 'Statement', 6, '6', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CONSIGNMENTNOTE', 'Consignment note', 8, '8', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'INVOICE', 'Invoice', 9, '9', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PURCHASEFORECAST', 'Purchase forecast', 10, '10', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PURCHASECREDIT', 'Purchase credit', 11, '11', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'REMITTANCEADVICE', 'Remittance advice', 12, '12', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PALLETLOAD', 'Pallet load', 13, '13', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CRM_NOTES', 'CRM notes', 14, '14', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CREDITORINVOICE', 'Creditor invoice', 15, '15', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'SUBCONTRACTORPAYMENT', 'Subcontractor payment', 16, '16', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CUSTOMERORDER', 'Customer order', 17, '17', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'SUPPORTNOTE', 'Support note', 18, '18', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CUSTOMERORDERCANCELLED', 'Customer order cancelled', 19, '19', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'DATAWIZARDREPORT', 'Data wizard report', 20, '20', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'DATAWIZARDFORM', 'Data wizard form', 21, '21', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PREDELIVERYCONFIRMATION', 'Pre delivery confirmation', 22, '22', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CUSTOMERORDERIMPORTEXCEPTIONS', 'Customer order import exceptions', 23, '23', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'SALESORDER_QUOTE', 'Sales order quote', 24, '24', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PROFORMAINVOICE_SALESQUOTE', 'Pro forma invoice sales quote', 25, '25', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PROFORMAINVOICE_SALESORDER', 'Pro forma invoice sales order', 26, '26', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CONSIGNMENT_POD', 'Consignment POD', 27, '27', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'PICKUPNOTIFICATION', 'Pickup notification', 28, '28', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'REJECTEDCUSTOMERORDER', 'Rejected customer order', 29, '29', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'STOCKORDER', 'Stock order', 30, '30', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CONSIGNPREDELIVERY', 'Consign pre delivery', 31, '31', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'MANIFESTCONSIGNMENTNONSCANNEDALERT', 'Manifest consignment non scanned alert', 32, '32', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CONSIGNMENT_AUDITLOG', 'Consignment audit log', 33, '33', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CONSIGNMENT_INTRANSIT_ALERT', 'Consignment in transit alert', 34, '34', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'DOCUMENT_TEMPLATE', 'Document template', 35, '35', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CONSIGNMENT_PICKUP_INTRANSIT_ALERT', 'Consignment pickup in transit alert', 36, '36', 0),
    ('EMAILLOGDETAIL_RUN_TYPE', 'CONSIGNINVOICECUSTSUMMARY', 'Consign invoice cust summary', 37, '37', 0)
GO
-- EMAILING_TYPE (eEmailingType): clsIssuesEmail, clsCompanyParent by NumField1; clsEmail by Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('EMAILING_TYPE', '1', 'Web consignment', 1, '1', 0),
    ('EMAILING_TYPE', '2', 'Support email', 2, '2', 0),
    ('EMAILING_TYPE', '3', 'PUR authorisation request', 3, '3', 0),
    ('EMAILING_TYPE', '4', 'Multi company', 4, '4', 0),
    ('EMAILING_TYPE', '5', 'PUR notification request', 5, '5', 0),
    ('EMAILING_TYPE', '6', 'Depot non delivery alert', 6, '6', 0),
    ('EMAILING_TYPE', '7', 'Default emailing type', 7, '7', 0),
    ('EMAILING_TYPE', '8', 'SMS failure email', 8, '8', 0)
GO
-- CRM_STATUS (eCRM_Status): clsCRM_Notes, clsCRM_StatusVariables.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('CRM_STATUS', 'OPEN', 'Open', 0, '0', 0),
    ('CRM_STATUS', 'CLOSED', 'Closed', 1, '1', 0)
GO
-- CRM_NOTES_TYPE (CRM_NotesType): clsEmail_CRM_Notes.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('CRM_NOTES_TYPE', 'DEBTOR', 'Debtor', 0, '0', 0),
    ('CRM_NOTES_TYPE', 'PROSPECT', 'Prospect', 1, '1', 0),
    ('CRM_NOTES_TYPE', 'CREDITOR', 'Creditor', 2, '2', 0)
GO
-- DOC_STORAGE_REF_TYPE (e_DocumentStorage_RefType): clsDocumentStorage, clsPrintManifest.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('DOC_STORAGE_REF_TYPE', 'PRODUCT', 'Product', 1, '1', 0),
    ('DOC_STORAGE_REF_TYPE', 'SUPPLIERPRODUCT', 'Supplier product', 2, '2', 0),
    ('DOC_STORAGE_REF_TYPE', 'FORMULA', 'Formula', 3, '3', 0),
    ('DOC_STORAGE_REF_TYPE', 'MFG_BOM', 'MFG BOM', 4, '4', 0),
    ('DOC_STORAGE_REF_TYPE', 'MFG_JOB', 'MFG JOB', 5, '5', 0),
    ('DOC_STORAGE_REF_TYPE', 'MFG_ROUTING', 'MFG routing', 6, '6', 0),
    ('DOC_STORAGE_REF_TYPE', 'QA_SCALE', 'QA scale', 7, '7', 0),
    ('DOC_STORAGE_REF_TYPE', 'CRM_NOTES', 'CRM notes', 8, '8', 0),
    ('DOC_STORAGE_REF_TYPE', 'EQUIP', 'EQUIP', 9, '9', 0),
    ('DOC_STORAGE_REF_TYPE', 'DEBTOR', 'Debtor', 10, '10', 0),
    ('DOC_STORAGE_REF_TYPE', 'CREDITOR', 'Creditor', 11, '11', 0),
    ('DOC_STORAGE_REF_TYPE', 'CREDITORINVOICE', 'Creditor invoice', 12, '12', 0),
    ('DOC_STORAGE_REF_TYPE', 'SERVICEJOB', 'Service job', 13, '13', 0),
    ('DOC_STORAGE_REF_TYPE', 'RMS_RECORD', 'RMS record', 14, '14', 0),
    ('DOC_STORAGE_REF_TYPE', 'SALES_ORDER', 'Sales order', 15, '15', 0),
    ('DOC_STORAGE_REF_TYPE', 'DEBTOR_INVOICE', 'Debtor invoice', 16, '16', 0),
    ('DOC_STORAGE_REF_TYPE', 'ISSUES', 'Issues', 17, '17', 0),
    ('DOC_STORAGE_REF_TYPE', 'CUSTOMER_ORDER', 'Customer order', 18, '18', 0),
    ('DOC_STORAGE_REF_TYPE', 'ASSETS', 'Assets', 19, '19', 0),
    ('DOC_STORAGE_REF_TYPE', 'PURCHASE_ORDER', 'Purchase order', 20, '20', 0),
    ('DOC_STORAGE_REF_TYPE', 'CONSIGNMENT', 'Consignment', 21, '21', 0)
GO
-- DOC_STORAGE_DOC_TYPE (e_DocumentStorage_DocType): clsDocumentStorage.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('DOC_STORAGE_DOC_TYPE', 'THIRDPARTYINVOICE', 'Third party invoice', 1, '1', 0)
GO
-- FIELD_VALIDATION_TYPE (eFieldValidationType): clsCustomExtender (by Code).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('FIELD_VALIDATION_TYPE', '1', 'Required', 1, '1', 0),
    ('FIELD_VALIDATION_TYPE', '2', 'Max length', 2, '2', 0),
    ('FIELD_VALIDATION_TYPE', '3', 'Min length', 3, '3', 0)
GO
-- FORM_MODIFIER_CONTEXT (eFormModifierContext): clsCommonFunctions.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('FORM_MODIFIER_CONTEXT', 'NONE', 'None', 0, '0', 0),
    ('FORM_MODIFIER_CONTEXT', 'POS', 'POS', 1, '1', 0)
GO
-- ICS_FORMS_REPORT_DESTINATION (enumICSFormsOutputDestination): clsICSForms, clsPrintManifest.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('ICS_FORMS_REPORT_DESTINATION', 'UNKNOWN', 'Unknown', 0, '0', 0),
    ('ICS_FORMS_REPORT_DESTINATION', 'PREVIEWWINDOW', 'Preview window', 1, '1', 0),
    ('ICS_FORMS_REPORT_DESTINATION', 'DIRECTTOPRINTER', 'Direct to printer', 2, '2', 0),
    ('ICS_FORMS_REPORT_DESTINATION', 'SAVETOPDF', 'Save to PDF', 4, '4', 0),
    ('ICS_FORMS_REPORT_DESTINATION', 'SAVETOHTML', 'Save to HTML', 5, '5', 0),
    ('ICS_FORMS_REPORT_DESTINATION', 'APPENDEDREPORT', 'Appended report', 1024, '1024', 0)
GO
-- ICS_FORMS_REPORT_FORMAT (enumICSFormsReportFormat): clsICSForms.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('ICS_FORMS_REPORT_FORMAT', 'UNKNOWN', 'Unknown', 0, '0', 0),
    ('ICS_FORMS_REPORT_FORMAT', 'LEGACY', 'Legacy', 1, '1', 0),
    ('ICS_FORMS_REPORT_FORMAT', 'DATAWIZARD', 'Data wizard', 10, '10', 0)
GO
-- ICS_FORMS_REPORT_ITEM (enumICSFormsReportItem): clsICSForms and the mail builders by NumField1; clsCustomExtender by Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('ICS_FORMS_REPORT_ITEM', '0', 'Unknown', 0, '0', 0),
    ('ICS_FORMS_REPORT_ITEM', '1', 'Asset', 1, '1', 0),
    ('ICS_FORMS_REPORT_ITEM', '1000', 'Consignment label', 1000, '1000', 0),
    ('ICS_FORMS_REPORT_ITEM', '1001', 'Consignment', 1001, '1001', 0),
    ('ICS_FORMS_REPORT_ITEM', '1002', 'Manifest line haul', 1002, '1002', 0),
    ('ICS_FORMS_REPORT_ITEM', '1003', 'Manifest local', 1003, '1003', 0),
    ('ICS_FORMS_REPORT_ITEM', '1004', 'Manifest pick slip', 1004, '1004', 0),
    ('ICS_FORMS_REPORT_ITEM', '1005', 'Web batch summary', 1005, '1005', 0),
    ('ICS_FORMS_REPORT_ITEM', '1006', 'Web consignment', 1006, '1006', 0),
    ('ICS_FORMS_REPORT_ITEM', '1007', 'Pre delivery confirmation', 1007, '1007', 0),
    ('ICS_FORMS_REPORT_ITEM', '1008', 'TMS POD', 1008, '1008', 0),
    ('ICS_FORMS_REPORT_ITEM', '1009', 'Manual consignment label', 1009, '1009', 0),
    ('ICS_FORMS_REPORT_ITEM', '1010', 'Consign pre delivery', 1010, '1010', 0),
    ('ICS_FORMS_REPORT_ITEM', '1011', 'Pickup notification', 1011, '1011', 0),
    ('ICS_FORMS_REPORT_ITEM', '1012', 'Manifest consignment non scanned alert', 1012, '1012', 0),
    ('ICS_FORMS_REPORT_ITEM', '1013', 'Consignment audit log', 1013, '1013', 0),
    ('ICS_FORMS_REPORT_ITEM', '1014', 'Consignment label returns', 1014, '1014', 0),
    ('ICS_FORMS_REPORT_ITEM', '1015', 'Consignment in transit alert', 1015, '1015', 0),
    ('ICS_FORMS_REPORT_ITEM', '1016', 'Web consignment copy', 1016, '1016', 0),
    ('ICS_FORMS_REPORT_ITEM', '1017', 'Manifest fatigue management', 1017, '1017', 0),
    ('ICS_FORMS_REPORT_ITEM', '1018', 'Pre delivery conf HTML', 1018, '1018', 0),
    ('ICS_FORMS_REPORT_ITEM', '1019', 'Consignment job sheet', 1019, '1019', 0),
    ('ICS_FORMS_REPORT_ITEM', '1020', 'Manifest load plan local', 1020, '1020', 0),
    ('ICS_FORMS_REPORT_ITEM', '1021', 'Manifest load plan line haul', 1021, '1021', 0),
    ('ICS_FORMS_REPORT_ITEM', '1022', 'TMS POP', 1022, '1022', 0),
    ('ICS_FORMS_REPORT_ITEM', '1023', 'Consignment quote', 1023, '1023', 0),
    ('ICS_FORMS_REPORT_ITEM', '1100', 'TMS invoice detailed', 1100, '1100', 0),
    ('ICS_FORMS_REPORT_ITEM', '1101', 'TMS invoice consolidated', 1101, '1101', 0),
    ('ICS_FORMS_REPORT_ITEM', '1102', 'TMS credit note', 1102, '1102', 0),
    ('ICS_FORMS_REPORT_ITEM', '1103', 'TMS invoice summary', 1103, '1103', 0),
    ('ICS_FORMS_REPORT_ITEM', '4000', 'Purchase order print', 4000, '4000', 0),
    ('ICS_FORMS_REPORT_ITEM', '7000', 'Package label', 7000, '7000', 0),
    ('ICS_FORMS_REPORT_ITEM', '7001', 'Package label lines', 7001, '7001', 0),
    ('ICS_FORMS_REPORT_ITEM', '7002', 'Sales order', 7002, '7002', 0),
    ('ICS_FORMS_REPORT_ITEM', '7003', 'Sales order despatch docket', 7003, '7003', 0),
    ('ICS_FORMS_REPORT_ITEM', '7004', 'Sales order picking slip', 7004, '7004', 0),
    ('ICS_FORMS_REPORT_ITEM', '7005', 'Sales order invoice', 7005, '7005', 0),
    ('ICS_FORMS_REPORT_ITEM', '7006', 'POS sales order invoice', 7006, '7006', 0),
    ('ICS_FORMS_REPORT_ITEM', '7007', 'POS layby invoice', 7007, '7007', 0),
    ('ICS_FORMS_REPORT_ITEM', '7008', 'POS till variance', 7008, '7008', 0),
    ('ICS_FORMS_REPORT_ITEM', '7009', 'Sales order quote', 7009, '7009', 0),
    ('ICS_FORMS_REPORT_ITEM', '7010', 'POS sales summary', 7010, '7010', 0),
    ('ICS_FORMS_REPORT_ITEM', '7011', 'POS department summary', 7011, '7011', 0),
    ('ICS_FORMS_REPORT_ITEM', '7012', 'POS staff summary', 7012, '7012', 0),
    ('ICS_FORMS_REPORT_ITEM', '7013', 'POS daily summary', 7013, '7013', 0),
    ('ICS_FORMS_REPORT_ITEM', '7014', 'POSEOD cash', 7014, '7014', 0),
    ('ICS_FORMS_REPORT_ITEM', '7015', 'POS sales hourly', 7015, '7015', 0),
    ('ICS_FORMS_REPORT_ITEM', '7016', 'POS sales total actually', 7016, '7016', 0),
    ('ICS_FORMS_REPORT_ITEM', '7017', 'Product barcode label', 7017, '7017', 0),
    ('ICS_FORMS_REPORT_ITEM', '7018', 'Product stock label', 7018, '7018', 0),
    ('ICS_FORMS_REPORT_ITEM', '7019', 'IMS delivery run report', 7019, '7019', 0),
    ('ICS_FORMS_REPORT_ITEM', '7020', 'Product barcode label small', 7020, '7020', 0),
    ('ICS_FORMS_REPORT_ITEM', '8000', 'WMS invoice', 8000, '8000', 0),
    ('ICS_FORMS_REPORT_ITEM', '8001', 'WMS picking slip', 8001, '8001', 0),
    ('ICS_FORMS_REPORT_ITEM', '8002', 'WMS despatch docket', 8002, '8002', 0),
    ('ICS_FORMS_REPORT_ITEM', '8003', 'WMS credit note', 8003, '8003', 0),
    ('ICS_FORMS_REPORT_ITEM', '8004', 'WMS stock movement kit pick', 8004, '8004', 0),
    ('ICS_FORMS_REPORT_ITEM', '8005', 'WMS consignment allocators docket', 8005, '8005', 0),
    ('ICS_FORMS_REPORT_ITEM', '8006', 'WMS invoice summary', 8006, '8006', 0),
    ('ICS_FORMS_REPORT_ITEM', '8007', 'WMS bulk pick slip', 8007, '8007', 0),
    ('ICS_FORMS_REPORT_ITEM', '8008', 'WMS bulk pick despatch docket', 8008, '8008', 0),
    ('ICS_FORMS_REPORT_ITEM', '8009', 'WMS bulk pick dangerous goods', 8009, '8009', 0),
    ('ICS_FORMS_REPORT_ITEM', '8010', 'WMS stock order receipt label', 8010, '8010', 0),
    ('ICS_FORMS_REPORT_ITEM', '8011', 'WMS stock order receipt docket', 8011, '8011', 0),
    ('ICS_FORMS_REPORT_ITEM', '8012', 'WMS pallet despatch document', 8012, '8012', 0),
    ('ICS_FORMS_REPORT_ITEM', '9000', 'Fin bank reconciliation', 9000, '9000', 0),
    ('ICS_FORMS_REPORT_ITEM', '9100', 'Fin debtor manual invoice', 9100, '9100', 0),
    ('ICS_FORMS_REPORT_ITEM', '9101', 'Third party invoice', 9101, '9101', 0),
    ('ICS_FORMS_REPORT_ITEM', '9102', 'Invoice state summary', 9102, '9102', 0),
    ('ICS_FORMS_REPORT_ITEM', '9103', 'Fin debtor manual credit note', 9103, '9103', 0),
    ('ICS_FORMS_REPORT_ITEM', '9104', 'Fin debtor manual quote', 9104, '9104', 0),
    ('ICS_FORMS_REPORT_ITEM', '9105', 'Fin debtor sales order invoice', 9105, '9105', 0),
    ('ICS_FORMS_REPORT_ITEM', '9106', 'Fin debtor sales order credit note', 9106, '9106', 0),
    ('ICS_FORMS_REPORT_ITEM', '9107', 'Fin debtor statement', 9107, '9107', 0),
    ('ICS_FORMS_REPORT_ITEM', '9108', 'Fin consign child cust summary', 9108, '9108', 0),
    ('ICS_FORMS_REPORT_ITEM', '9109', 'Fin general journal', 9109, '9109', 0),
    ('ICS_FORMS_REPORT_ITEM', '9110', 'Fin general journal distribution', 9110, '9110', 0),
    ('ICS_FORMS_REPORT_ITEM', '9111', 'Fin creditor payment remittance', 9111, '9111', 0),
    ('ICS_FORMS_REPORT_ITEM', '9112', 'Fin creditor payment voucher', 9112, '9112', 0),
    ('ICS_FORMS_REPORT_ITEM', '9113', 'Fin payout', 9113, '9113', 0),
    ('ICS_FORMS_REPORT_ITEM', '15000', 'Input VAT report', 15000, '15000', 0),
    ('ICS_FORMS_REPORT_ITEM', '15001', 'Output VAT report', 15001, '15001', 0),
    ('ICS_FORMS_REPORT_ITEM', '15002', 'Inventory VAT report', 15002, '15002', 0)
GO
-- IMAGE_DOCUMENT_TYPE (eImageDocType): clsImageSize (by NumField5).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1], [NumField5]) VALUES
    ('IMAGE_DOCUMENT_TYPE', 'PRODUCT', 'Product', 1, '1', 0, 1),
    ('IMAGE_DOCUMENT_TYPE', 'INVOICESIGNATURE', 'Invoice signature', 2, '2', 0, 2),
    ('IMAGE_DOCUMENT_TYPE', 'POD', 'POD', 3, '3', 0, 3),
    ('IMAGE_DOCUMENT_TYPE', 'TRIPANSSIGNATURE', 'Trip ans signature', 4, '4', 0, 4),
    ('IMAGE_DOCUMENT_TYPE', 'OTHER', 'Other', 5, '5', 0, 5),
    ('IMAGE_DOCUMENT_TYPE', 'RMS_RECORD', 'RMS record', 6, '6', 0, 6),
    ('IMAGE_DOCUMENT_TYPE', 'SCALE', 'SCALE', 7, '7', 0, 7),
    ('IMAGE_DOCUMENT_TYPE', 'EQUIPMENT', 'Equipment', 8, '8', 0, 8),
    ('IMAGE_DOCUMENT_TYPE', 'DEBTOR', 'Debtor', 9, '9', 0, 9),
    ('IMAGE_DOCUMENT_TYPE', 'WAREHOUSE', 'Warehouse', 10, '10', 0, 10),
    ('IMAGE_DOCUMENT_TYPE', 'CONSIGNMENTPHOTO', 'Consignment photo', 11, '11', 0, 11),
    ('IMAGE_DOCUMENT_TYPE', 'PRODUCTSALESGROUP', 'Product sales group', 12, '12', 0, 12)
GO
-- IMAGE_FORMAT (eImageFormat): clsImageSize.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('IMAGE_FORMAT', 'GIF', 'Gif', 1, '1', 0),
    ('IMAGE_FORMAT', 'TIFF', 'Tiff', 2, '2', 0),
    ('IMAGE_FORMAT', 'JPEG', 'Jpeg', 3, '3', 0),
    ('IMAGE_FORMAT', 'BMP', 'Bmp', 4, '4', 0),
    ('IMAGE_FORMAT', 'PNG', 'Png', 5, '5', 0)
GO
-- MANIFEST_SMS_STATUS (EnumManifestSmsStatus): clsSendSMS_MessageMedia.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('MANIFEST_SMS_STATUS', 'UNKNOWN', 'Unknown', 0, '0', 0),
    ('MANIFEST_SMS_STATUS', 'MANIFESTNOTIFYSENT', 'Manifest notify sent', 1, '1', 0),
    ('MANIFEST_SMS_STATUS', 'MANIFESTNEXTJOBSENT', 'Manifest next job sent', 2, '2', 0),
    ('MANIFEST_SMS_STATUS', 'MANIFESTNEXTJOBFAILED', 'Manifest next job failed', 3, '3', 0)
GO
-- TEMPLATE_GROUP (EnumTemplateGroup): clsDocumentTemplate.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('TEMPLATE_GROUP', 'DEBTOR', 'Debtor', 1, '1', 0),
    ('TEMPLATE_GROUP', 'SUPPORT', 'Support', 2, '2', 0),
    ('TEMPLATE_GROUP', 'COMPANYINFO', 'Company info', 3, '3', 0),
    ('TEMPLATE_GROUP', 'PROSPECT', 'Prospect', 4, '4', 0)
GO
-- TELEPHONE_TYPE (TelephoneType): clsTelephoneVar and clsMailMerge_SQLStatement (by FlagField1); clsCustomerOrder reads the Code as a number.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1], [FlagField3]) VALUES
    ('TELEPHONE_TYPE', '0', 'Telephone', 0, '0', 0, 0),
    ('TELEPHONE_TYPE', '1', 'Fax', 1, '1', 1, 0)
GO
-- TYREREPAIR_STATUS (eTyreRepairStatus): clsTyreRepairStatusVar, clsTyreRepairs.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('TYREREPAIR_STATUS', 'ENTERED', 'Entered', 1, '1', 0),
    ('TYREREPAIR_STATUS', 'REPAIRED', 'Repaired', 2, '2', 0),
    ('TYREREPAIR_STATUS', 'COMPLETED', 'Completed', 3, '3', 0),
    ('TYREREPAIR_STATUS', 'CANCELLED', 'Cancelled', 9, '9', 0)
GO
-- TASKPREVFOLLMONTH (eTaskPrevFollMonth): clsTaskPrevFollMonthVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('TASKPREVFOLLMONTH', 'RUNASRESCHEDULED', 'Run as rescheduled', 1, '1', 0)
GO
-- COST_DISPLAY_METHOD (EnumCostDiplayMethod): clsCostDisplayMethodVar.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('COST_DISPLAY_METHOD', 'LASTLANDEDCOST', 'Last landed cost', 1, '1', 0),
    ('COST_DISPLAY_METHOD', 'LASTPURCHASECOST', 'Last purchase cost', 2, '2', 0)
GO
-- ICS_SYSTEM_MODULE (enumICSModules): clsModulesInstalled (FlagField1 1 when the site has the module).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('ICS_SYSTEM_MODULE', 'TRANSPORT', 'Transport', 1, '1', 0),
    ('ICS_SYSTEM_MODULE', 'REPAIRSANDMAINTENANCE', 'Repairs and maintenance', 2, '2', 0),
    ('ICS_SYSTEM_MODULE', 'CRM', 'CRM', 3, '3', 0),
    ('ICS_SYSTEM_MODULE', 'PURCHASING', 'Purchasing', 4, '4', 0),
    ('ICS_SYSTEM_MODULE', 'MANUFACTURING', 'Manufacturing', 5, '5', 0),
    ('ICS_SYSTEM_MODULE', 'FORMULATION', 'Formulation', 6, '6', 0),
    ('ICS_SYSTEM_MODULE', 'INVENTORY', 'Inventory', 7, '7', 0),
    ('ICS_SYSTEM_MODULE', 'WAREHOUSE', 'Warehouse', 8, '8', 0),
    ('ICS_SYSTEM_MODULE', 'FINANCIAL', 'Financial', 9, '9', 0),
    ('ICS_SYSTEM_MODULE', 'ASSETS', 'Assets', 10, '10', 0),
    ('ICS_SYSTEM_MODULE', 'SUPPORT', 'Support', 11, '11', 0),
    ('ICS_SYSTEM_MODULE', 'MOBILEINTERFACE', 'Mobile interface', 12, '12', 0),
    ('ICS_SYSTEM_MODULE', 'FATIGUE', 'Fatigue', 13, '13', 0),
    ('ICS_SYSTEM_MODULE', 'ET', 'ET', 14, '14', 0),
    ('ICS_SYSTEM_MODULE', 'BULKEMAILING', 'Bulk emailing', 15, '15', 0),
    ('ICS_SYSTEM_MODULE', 'THAIFINANCE', 'Thai finance', 16, '16', 0),
    ('ICS_SYSTEM_MODULE', 'RECORDS', 'Records', 17, '17', 0),
    ('ICS_SYSTEM_MODULE', 'ICS_SMS', 'ICS SMS', 18, '18', 0),
    ('ICS_SYSTEM_MODULE', 'GLOBALDIRECTORY', 'Global directory', 19, '19', 0),
    ('ICS_SYSTEM_MODULE', 'ENUMICSTHAIGST', 'Enum ICS thai GST', 20, '20', 0),
    ('ICS_SYSTEM_MODULE', 'BOOKKEEPER_AU', 'BOOKKEEPER AU', 21, '21', 0),
    ('ICS_SYSTEM_MODULE', 'SALES', 'Sales', 22, '22', 0),
    ('ICS_SYSTEM_MODULE', 'THAI_TAX', 'Thai tax', 23, '23', 0),
    ('ICS_SYSTEM_MODULE', 'SELRERIXTHAILAND1_6_2_168', 'Selrerix thailand1 6 2 168', 24, '24', 0),
    ('ICS_SYSTEM_MODULE', 'CURRENCYMODULE', 'Currency module', 25, '25', 0),
    ('ICS_SYSTEM_MODULE', 'PAYROLL', 'Payroll', 26, '26', 0),
    ('ICS_SYSTEM_MODULE', 'LOGISTICS', 'Logistics', 27, '27', 0),
    ('ICS_SYSTEM_MODULE', 'MODDIVISIONS_ACTIVATED', 'Mod divisions activated', 28, '28', 0),
    ('ICS_SYSTEM_MODULE', 'CREDIT', 'Credit', 29, '29', 0),
    ('ICS_SYSTEM_MODULE', 'INSURANCE_REPAIR', 'Insurance repair', 30, '30', 0),
    ('ICS_SYSTEM_MODULE', 'ACCOUNTING_AUSTRALIA', 'Accounting australia', 31, '31', 0),
    ('ICS_SYSTEM_MODULE', 'THAILAND', 'THAILAND', 32, '32', 0),
    ('ICS_SYSTEM_MODULE', 'INTMODULE_COMPANY_LINK', 'Int module company link', 33, '33', 0),
    ('ICS_SYSTEM_MODULE', 'ENVOY', 'Envoy', 34, '34', 0),
    ('ICS_SYSTEM_MODULE', 'CONFIRM_PRINT_POST', 'CONFIRM PRINT POST', 35, '35', 0),
    ('ICS_SYSTEM_MODULE', 'WITHHOLDINGTAX', 'Withholding tax', 36, '36', 0),
    ('ICS_SYSTEM_MODULE', 'SA_CASHREGISTER', 'SA cash register', 37, '37', 0),
    ('ICS_SYSTEM_MODULE', 'ADDRESSMNG', 'Address mng', 38, '38', 0),
    ('ICS_SYSTEM_MODULE', 'TAXATION', 'Taxation', 39, '39', 0)
GO
-- SHORT_MONTH_DAY_ACTION (eShortMonthDayAction): cls_TaskSchedule (by Code).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('SHORT_MONTH_DAY_ACTION', '0', 'Undefined', 0, '0', 0),
    ('SHORT_MONTH_DAY_ACTION', '1', 'Skip', 1, '1', 0),
    ('SHORT_MONTH_DAY_ACTION', '2', 'Last day', 2, '2', 0),
    ('SHORT_MONTH_DAY_ACTION', '3', 'Second last day', 3, '3', 0),
    ('SHORT_MONTH_DAY_ACTION', '4', 'First day of next month', 4, '4', 0),
    ('SHORT_MONTH_DAY_ACTION', '5', 'No short month adjust', 5, '5', 0)
GO
-- PRICING_TABLE_TYPE_ENUM (enumPricingTableType): clsImport.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('PRICING_TABLE_TYPE_ENUM', 'NONE', 'None', 0, '0', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'FIXED_NOTHING', 'Fixed nothing', 1, '1', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'RATE', 'Rate', 2, '2', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'BASE', 'Base', 3, '3', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'BLANKET', 'Blanket', 4, '4', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'INVOICE', 'INVOICE', 5, '5', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRICING_HEADER', 'PRICING HEADER', 26, '26', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRICING_CODES_MAIN', 'Pricing codes main', 27, '27', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRICING_ITEM', 'Pricing item', 28, '28', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRICING_CALC_METHOD', 'Pricing calc method', 29, '29', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'FLAT_OR_CUMULATIVE', 'Flat or cumulative', 30, '30', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'DEBTOR', 'Debtor', 31, '31', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'CREDITOR', 'CREDITOR', 32, '32', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'CUSTOMER_GROUP', 'CUSTOMER GROUP', 33, '33', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRINCIPAL', 'PRINCIPAL', 34, '34', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'WAREHOUSE', 'WAREHOUSE', 35, '35', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRODUCT', 'Product', 36, '36', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRODUCTSTYLE', 'Product style', 37, '37', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRODUCT_GROUP', 'PRODUCT GROUP', 38, '38', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PRODUCT_TYPE', 'PRODUCT TYPE', 39, '39', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'UNITOFMEASURE', 'Unit of measure', 40, '40', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'PACKAGETYPE', 'PACKAGETYPE', 41, '41', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'CHARGETYPE', 'CHARGETYPE', 42, '42', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'CHARGE_ZONE', 'Charge zone', 43, '43', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'COMMODITY_CODE', 'Commodity code', 44, '44', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'SERVICE', 'Service', 45, '45', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'FREIGHTTYPE', 'Freight type', 46, '46', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'LOADTYPE', 'Load type', 47, '47', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TRANSPORTMODE', 'Transport mode', 48, '48', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'VEHICLETYPE', 'Vehicle type', 49, '49', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'CARRIER', 'Carrier', 50, '50', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'DRIVER', 'Driver', 51, '51', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'ROUTE', 'Route', 52, '52', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'SENDER_RECEIVER', 'Sender receiver', 53, '53', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'RECEIVER', 'Receiver', 54, '54', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'FROMDEPOT', 'From depot', 55, '55', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TODEPOT', 'To depot', 56, '56', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'FROMPUDAREA', 'From PUD area', 57, '57', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TOPUDAREA', 'To PUD area', 58, '58', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'FROMDELIVERYZONE', 'From delivery zone', 59, '59', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TODELIVERYZONE', 'To delivery zone', 60, '60', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'FROMAREA', 'From area', 61, '61', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TOAREA', 'To area', 62, '62', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TOZONE', 'To zone', 63, '63', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'ARRIVE_DEPFROM', 'Arrive dep from', 64, '64', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'SUBCONTRACTORZONE', 'SUBCONTRACTORZONE', 65, '65', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'SUB_CONTRACTOR_CODE', 'Sub contractor code', 66, '66', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'SUB_CONTRACTOR_CHARGE_ACCOUNT', 'Sub contractor charge account', 67, '67', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'STORAGE_LOCATION_TYPE', 'Storage location type', 68, '68', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TOTALITEM', 'Total item', 69, '69', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'TOTALCUBIC', 'Total cubic', 70, '70', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'VALUEADDINGTYPE', 'Value adding type', 71, '71', 0),
    ('PRICING_TABLE_TYPE_ENUM', 'RATECARD_RETURN_RECIPROCAL', 'Ratecard return reciprocal', 72, '72', 0)
GO
-- SUPPORT_STATUS (eSupportStatus): clsSupport_StatusVariables.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('SUPPORT_STATUS', 'Open', 'Open', 0, '0', 0),
    ('SUPPORT_STATUS', 'Received', 'Received', 1, '1', 0),
    ('SUPPORT_STATUS', 'Investigation', 'Investigation', 2, '2', 0),
    ('SUPPORT_STATUS', 'Specification', 'Specification', 3, '3', 0),
    ('SUPPORT_STATUS', 'Estimation', 'Estimation', 4, '4', 0),
    ('SUPPORT_STATUS', 'Quoted', 'Quoted', 5, '5', 0),
    ('SUPPORT_STATUS', 'Accepted', 'Accepted', 6, '6', 0),
    ('SUPPORT_STATUS', 'Scheduled', 'Scheduled', 7, '7', 0),
    ('SUPPORT_STATUS', 'Completed', 'Completed', 8, '8', 0),
    ('SUPPORT_STATUS', 'QualityControl', 'Quality control', 9, '9', 0),
    ('SUPPORT_STATUS', 'Rework', 'Rework', 10, '10', 0),
    ('SUPPORT_STATUS', 'InstalledTest', 'Installed test', 11, '11', 0),
    ('SUPPORT_STATUS', 'InstalledLive', 'Installed live', 12, '12', 0),
    ('SUPPORT_STATUS', 'OnHold', 'On hold', 13, '13', 0),
    ('SUPPORT_STATUS', 'Cancelled', 'Cancelled', 14, '14', 0),
    ('SUPPORT_STATUS', 'FollowUp', 'Follow up', 15, '15', 0),
    ('SUPPORT_STATUS', 'Closed', 'Closed', 16, '16', 0)
GO
-- SUPPORT_FIN_STATUS (eSupportFinancialStatus): clsSupport_FinStatusVariables.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Value], [FlagField1]) VALUES
    ('SUPPORT_FIN_STATUS', 'ENTERED', 'Entered', 0, '0', 0),
    ('SUPPORT_FIN_STATUS', 'SUPPORT', 'Support', 1, '1', 0),
    ('SUPPORT_FIN_STATUS', 'PRICED', 'Priced', 2, '2', 0),
    ('SUPPORT_FIN_STATUS', 'READY_TO_INVOICE', 'Ready to invoice', 3, '3', 0),
    ('SUPPORT_FIN_STATUS', 'INVOICED_COMPLETED', 'Invoiced completed', 4, '4', 0),
    ('SUPPORT_FIN_STATUS', 'CANCELLED', 'Cancelled', 5, '5', 0)
GO

-- ==== End of the schema ====
