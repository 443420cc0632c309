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
    [TextField4] NVARCHAR(255) NULL,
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
    [GUID] UNIQUEIDENTIFIER NULL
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
    [DefaultID] INT NULL,
    [Hide] INT NULL,
    [Mandatory] INT NULL,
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
    [GUID] UNIQUEIDENTIFIER NULL,
    [UpdateDateTimeOffset] DATETIMEOFFSET NULL
)
GO
CREATE TABLE [WMS_Warehouse] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(50) NULL,
    [Description] NVARCHAR(255) NULL,
    [GUID] UNIQUEIDENTIFIER NULL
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
    [SuperUser] INT NOT NULL DEFAULT 0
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
    [Name] NVARCHAR(255) NULL
)
GO
CREATE TABLE [PickupDeliveryArea] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Code] NVARCHAR(100) NULL,
    [Description] NVARCHAR(255) NULL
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
    [Description] NVARCHAR(255) NULL
)
GO
-- Grid definitions: a grid's query ([SQL_Statements]) and its columns ([GridInfo]), both by Name.
CREATE TABLE [SQL_Statements] (
    [ID] INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(100) NOT NULL,
    [SQL_Statement] NVARCHAR(MAX) NULL,
    [Order_By] NVARCHAR(255) NULL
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
    [Search_IsDefault] INT NOT NULL DEFAULT 0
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
    [LastUpdatedByID] INT NOT NULL DEFAULT 0
)
GO
-- The parameters every job reads: the Yes/No list (NumField1 holds YesNoType), the client
-- preference groups and the preference fields that the jobs ask for.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('YESNO', 'N', 'No', 0)
GO
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('YESNO', 'Y', 'Yes', 1)
GO
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'ADDRESS', 'Address')
GO
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'DO_NOT_AUTOMATICALLY_GEOCODE', 'Do not geocode addresses when they are saved')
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
