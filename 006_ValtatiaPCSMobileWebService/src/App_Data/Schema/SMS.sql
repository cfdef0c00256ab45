-- SMS (sales) database of the PCS Mobile system, in plain T-SQL: one CREATE TABLE per table.
-- Tables and columns are those the code reads and writes on the SMS connection: 006's generated classes (Orders,
-- Company, Config), 003's SMSDBConfig, SMSDBOrders, SMSDBOrdersDelivery, SMSDBOrdersInformation and SMSPricings,
-- 009's Invoice, and the mobile app's (005) SQL on SQLSMSConnectionString. Types follow how the code reads each
-- column and the parameter types it sends; IDENTITY keys are those whose rows are inserted without the key.
-- Left out on purpose: ValidateOrders, which 005 creates itself when it is missing.
-- Tables the PCS and SMS code both name (Product, ProductType, ProductRetail*, Vehicle) hold the columns of both.
-- Delivery and ProductLocation are separate tables in each database (see PCS.sql).

CREATE TABLE [Company] (
    [CompanyID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SuburbID] INT NOT NULL DEFAULT 0,
    [CompanyName] VARCHAR(MAX) NOT NULL DEFAULT '',
    [CompanyAddress] VARCHAR(MAX) NOT NULL DEFAULT '',
    [StateID] INT NOT NULL DEFAULT 0,
    [CompanyPricingLevel] SMALLINT NOT NULL DEFAULT 0,
    [CompanyInactive] BIT NOT NULL DEFAULT 0,
    [CompanyWebsite] VARCHAR(MAX) NOT NULL DEFAULT '',
    [CompanyTruckRunNo] INT NOT NULL DEFAULT 0,
    [CompanyDeliveryPriority] INT NOT NULL DEFAULT 0,
    [CompanyTerminalNo] BIGINT NOT NULL DEFAULT 0,
    [CompanyTypeID] SMALLINT NOT NULL DEFAULT 0,
    [CompanyCode] VARCHAR(MAX) NOT NULL DEFAULT '',
    [CompanyPostalAddress] VARCHAR(MAX) NULL,
    [CompanyStatus] SMALLINT NULL,
    [CompanyEditDate] DATETIME NULL,
    [CompanyRebate] SMALLMONEY NULL,
    [GroupID] INT NULL,
    [CompanyCreditDays] VARCHAR(MAX) NULL,
    [CompanyRequiresOrderNo] BIT NULL,
    [CompanyEmailAddress] VARCHAR(MAX) NULL,
    [CompanyFax] VARCHAR(MAX) NULL,
    [CompanyTel] VARCHAR(MAX) NULL,
    [CompanyCustomText3] VARCHAR(MAX) NULL,
    [CompanyCustomText2] VARCHAR(MAX) NULL,
    [CompanyCustomText1] VARCHAR(MAX) NULL,
    [CompanyCustomText5] VARCHAR(MAX) NULL,
    [CompanyCustomText4] VARCHAR(MAX) NULL,
    [CompanyStandingOrderNoDate] DATETIME NULL,
    [CompanyStandingOrderNo] VARCHAR(MAX) NULL,
    [CompanyNote] VARCHAR(MAX) NULL,
    [HooksOnLoan] INT NULL,
    [CompanyReferenceCode] VARCHAR(MAX) NULL,
    [CompanyDiscount] SMALLMONEY NULL,
    [CompanyOrderNote] VARCHAR(MAX) NULL,
    [CompanySalesNote] VARCHAR(MAX) NULL,
    [CompanyEntity] VARCHAR(MAX) NULL,
    [CompanyPostcode] VARCHAR(MAX) NULL,
    [CompanyContact] VARCHAR(MAX) NULL,
    [CompanyIsSynch] BIT NULL,
    [CompanyIsEnableCarton] BIT NULL,
    [HQID] INT NULL,
    [CountryID] UNIQUEIDENTIFIER NULL,
    [ExcludeExport] BIT NULL,
    [CompanyNotifyBackOrder] BIT NULL,
    [CompanyReqCtnPacking] BIT NULL,
    [CompanyModified] DATETIME NULL,
    [CompanyEmailOnExport] BIT NULL,
    [CompanyMargin] DECIMAL(29,9) NULL,
    [CompanyExoAccNo] NVARCHAR(MAX) NULL,
    [CompanyConsumerKey] NVARCHAR(MAX) NULL,
    [CompanyConsumerSecret] NVARCHAR(MAX) NULL,
    [CompanyABN] NVARCHAR(MAX) NULL,
    [CompanyEnableBatchLot] BIT NULL,
    [FreightCompanyID] INT NULL,
    [SiteID] INT NULL,
    [VendorNo] NVARCHAR(MAX) NULL,
    [VendorName] NVARCHAR(MAX) NULL,
    [SalesForceAccountSFID] NVARCHAR(MAX) NULL,
    [SaleManager] VARCHAR(MAX) NULL,
    [ExcludeEmailInvoice] BIT NULL,
    [CompanyCurrencyCode] VARCHAR(MAX) NULL,
    [IsDistributionCentre] BIT NULL,
    [PaymentTermID] INT NULL,
    [IncotermID] INT NULL,
    [MinDeliveryDays] INT NULL,
    [IntegrationSystemCompanyID] NVARCHAR(MAX) NULL,
    [CompanyExcludeReport] BIT NOT NULL DEFAULT 0,
    [CompanyDeliveryNote] VARCHAR(MAX) NULL,
    [CompanyShopKey] VARCHAR(MAX) NULL,
    [CompanyOpeningTime] VARCHAR(MAX) NULL,
    [FuelLevyMode] INT NOT NULL DEFAULT 0,
    [FuelLevyCost] DECIMAL(29,9) NULL,
    [IntegrationSystemCompanySource] VARCHAR(MAX) NULL
);

CREATE TABLE [CompanyType] (
    [CompanyTypeID] SMALLINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyTypeDesc] NVARCHAR(MAX) NULL
);

CREATE TABLE [Config] (
    [fldConfigKey] VARCHAR(100) NOT NULL PRIMARY KEY,
    [fldConfigValue] VARCHAR(MAX) NULL,
    [ConfigDescription] NVARCHAR(MAX) NULL
);

CREATE TABLE [CreditReason] (
    [CreditReasonID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditReasonDescription] NVARCHAR(MAX) NULL,
    [CreditReasonActive] BIT NULL,
    [CreditReasonNotificationEmail] NVARCHAR(MAX) NULL,
    [CreditReasonNotificationActive] BIT NULL
);

CREATE TABLE [CUSTOMER] (
    [fldCustomerID] BIGINT NOT NULL PRIMARY KEY,
    [fldCustomerName] NVARCHAR(MAX) NULL
);

CREATE TABLE [Cypher] (
    [CyhperType] INT NOT NULL PRIMARY KEY
);

CREATE TABLE [Delivery] (
    [VehicleID] INT NULL,
    [DeliveryDate] DATE NULL,
    [EmployeeID] INT NULL,
    [DeliveryInactive] BIT NULL,
    [DeliveryNote] NVARCHAR(MAX) NULL,
    [DeliveryID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldDeliveryLocation] NVARCHAR(MAX) NULL,
    [fldDeliveryTransportCompany] NVARCHAR(MAX) NULL,
    [fldDeliveryTemp] DECIMAL(18,4) NULL,
    [fldDeliveryTrailerHygieneSatisfactory] BIT NULL
);

CREATE TABLE [DeliveryDestination] (
    [DeliveryDestinationID] BIGINT NOT NULL PRIMARY KEY,
    [DeliveryDestinationName] NVARCHAR(MAX) NULL
);

CREATE TABLE [DeliveryDetails] (
    [DeliveryDetailsID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DeliveryID] BIGINT NULL,
    [OrderID] INT NULL,
    [DeliveryPriority] SMALLINT NULL,
    [DeliveryInstructions] NVARCHAR(MAX) NULL,
    [Uploaded] BIT NULL,
    [Updated] BIT NULL,
    [DeliveryDetailsNote] NVARCHAR(MAX) NULL,
    [DeliveryComplete] BIT NULL
);

CREATE TABLE [DeliveryEvent] (
    [DeliveryEventID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DeliveryID] BIGINT NULL,
    [OrderID] INT NULL,
    [DeliveryAcceptPerson] NVARCHAR(MAX) NULL,
    [DeliveryAcceptSignature] VARBINARY(MAX) NULL,
    [PaymentType] NVARCHAR(MAX) NULL,
    [PaymentAmount] DECIMAL(18,4) NULL,
    [DeliveryAcceptTimestamp] DATETIME NULL,
    [DeliverEmployeeID] INT NULL,
    [DeliveredCartonCount] INT NULL,
    [DeliveredHookCount] INT NULL,
    [HooksUsed] INT NULL,
    [HooksReturned] INT NULL,
    [DeviceID] INT NULL
);

CREATE TABLE [DeliveryPallet] (
    [VehicleName] NVARCHAR(MAX) NULL,
    [PalletID] BIGINT NULL,
    [DeliveryDate] DATE NULL,
    [DeliveryDestinationID] BIGINT NULL,
    [DeliveryID] BIGINT NULL
);

CREATE TABLE [Employee] (
    [EmployeeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeFirstName] NVARCHAR(MAX) NULL,
    [EmployeeLastName] NVARCHAR(MAX) NULL,
    [EmployeeCode] INT NULL
);

CREATE TABLE [FreightCompany] (
    [FreightCompanyID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FreightCompanyDescription] NVARCHAR(MAX) NULL,
    [FreightCompanyActive] BIT NULL
);

CREATE TABLE [Group] (
    [GroupID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupName] NVARCHAR(MAX) NULL
);

CREATE TABLE [Incoterms] (
    [IncotermID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [IncotermCode] NVARCHAR(MAX) NULL,
    [IncotermDescription] NVARCHAR(MAX) NULL
);

CREATE TABLE [Orders] (
    [OrderID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeID] INT NOT NULL DEFAULT 0,
    [OrderedDate] DATETIME NOT NULL DEFAULT GETDATE(),
    [OrderInstructions] VARCHAR(MAX) NOT NULL DEFAULT '',
    [OrderPackaged] BIT NOT NULL DEFAULT 0,
    [OrderPickup] BIT NOT NULL DEFAULT 0,
    [OrderCheckoutDate] DATETIME NOT NULL DEFAULT GETDATE(),
    [OrderInactive] BIT NOT NULL DEFAULT 0,
    [OrderNo] VARCHAR(MAX) NOT NULL DEFAULT '',
    [OrderHalfPackaged] BIT NOT NULL DEFAULT 0,
    [CompanyID] INT NULL,
    [OrderNote] VARCHAR(MAX) NOT NULL DEFAULT '',
    [OrderDelivery] BIT NOT NULL DEFAULT 0,
    [OrderExported] BIT NULL,
    [OrderReady] BIT NULL,
    [OrderHookCount] INT NULL,
    [OrderCartonCount] INT NULL,
    [OrderAccountID] VARCHAR(MAX) NULL,
    [OrderSlip] BIT NULL,
    [OrderLockDateTime] DATETIME NULL,
    [OrderLocked] BIT NULL,
    [OrdersLocationID] INT NULL,
    [OrderPrinted] BIT NULL,
    [CreditInvoiceNum] VARCHAR(MAX) NULL,
    [CreditNote] VARCHAR(MAX) NULL,
    [CreditReasonID] INT NULL,
    [SalesRepID] INT NULL,
    [FreightCompanyID] INT NULL,
    [OrderDiscount] SMALLMONEY NULL,
    [OrderUploaded] BIT NULL,
    [OrderUpdatePackedDate] DATETIME NULL,
    [OrderItemsOrdered] DECIMAL(29,9) NULL,
    [OrderItemsPicked] DECIMAL(29,9) NULL,
    [OrderTotal] DECIMAL(29,9) NULL,
    [OrderExportedDate] DATETIME NULL,
    [OrderSource] NVARCHAR(MAX) NULL,
    [OrderTotalInc] DECIMAL(29,9) NULL,
    [OrderCreditID] DECIMAL(29,9) NULL,
    [OrderFreshCarton] INT NULL,
    [OrderFrozenCarton] INT NULL,
    [OrderPalletCount] INT NULL,
    [OrderIsFromStore] BIT NULL,
    [OrderIsSync] BIT NULL,
    [OrderMYOBInv] NVARCHAR(MAX) NULL,
    [OrderCreatedSource] NVARCHAR(MAX) NULL,
    [OrderRemoteID] UNIQUEIDENTIFIER NULL,
    [OrderCompanyDiscount] SMALLMONEY NULL,
    [OrderPrintedDate] DATETIME NULL,
    [OrderWeightPicked] DECIMAL(29,9) NULL,
    [OrderExportedProDoc] BIT NULL,
    [OrderExportedDateProDoc] DATETIME NULL,
    [OrderExportedSalesForce] BIT NULL,
    [OrderExportedDateSalesForce] DATETIME NULL,
    [OrderFirstPrintedDateTime] DATETIME NULL,
    [SalesForceOrderSFID] NVARCHAR(MAX) NULL,
    [OrderPurchaseOrderNo] NVARCHAR(MAX) NULL,
    [OrderConNoteNo] NVARCHAR(MAX) NULL,
    [IsGroupInvoicing] BIT NULL,
    [OrderPOAUploaded] BIT NULL,
    [OrderASNUploaded] BIT NULL,
    [OrderEmailedDate] DATETIME NULL,
    [OrderUpdatedDate] DATETIME NULL,
    [OrderCurrencyCode] VARCHAR(MAX) NULL,
    [OrderExchangeRate] DECIMAL(29,9) NULL,
    [OrderExchangeRateDate] DATETIME NULL,
    [OrderExchangeRateDealNumber] VARCHAR(MAX) NULL,
    [OrderExchangeRateLocked] BIT NULL,
    [OrderPOReceiveConfirmed] BIT NULL,
    [OrderProcessed] BIT NULL,
    [OrderProcessedDate] DATETIME NULL,
    [OrderEmailed] BIT NULL,
    [OrderASNNumber] VARCHAR(MAX) NULL,
    [IncotermID] INT NULL,
    [OrderEmailNotified] BIT NULL,
    [OrderEmailNotifiedDate] DATETIME NULL,
    [OrderApplyFreight] BIT NULL,
    [OrderBuyerCode] VARCHAR(MAX) NULL,
    [OrderSupplierCode] VARCHAR(MAX) NULL,
    [OrderShipToDCCode] VARCHAR(MAX) NULL,
    [OrderVersionNo] VARCHAR(MAX) NULL,
    [OrderDeliveryDate] DATETIME NULL,
    [OrderLockMachine] VARCHAR(MAX) NULL,
    [OrderLockBy] VARCHAR(MAX) NULL,
    [PaymentTermID] INT NULL,
    [OrderCreditDays] VARCHAR(MAX) NULL,
    [OrderPickSlipPrinted] BIT NULL,
    [OrderPickSlipPrintedDate] DATETIME NULL,
    [OrderExcludeReport] BIT NOT NULL DEFAULT 0,
    [OrderPriceReset] BIT NOT NULL DEFAULT 0,
    [OrderPriceResetDate] DATETIME NULL,
    [ExternalOrderID] NVARCHAR(MAX) NULL,
    [OrderConfirmationSMS] BIT NOT NULL DEFAULT 0,
    [OrderConfirmationSMSDate] DATETIME NULL,
    [OrderExportedBC] BIT NULL,
    [OrderExportedBCDate] DATETIME NULL,
    [OrderManualDiscount] DECIMAL(29,9) NOT NULL DEFAULT 0,
    [OrderTypeID] INT NOT NULL DEFAULT 0,
    [LinkedOrderID] BIGINT NULL,
    [PickUpLocation] NVARCHAR(MAX) NULL,
    [FuelLevyApplied] BIT NOT NULL DEFAULT 0,
    [ExportedQuickb2b] BIT NULL,
    [ExportedQuickb2bDate] DATETIME2(7) NULL,
    [Quickb2bOrderLocked] BIT NULL
);

CREATE TABLE [OrdersDelivery] (
    [OrderDeliveryID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderID] INT NULL,
    [OnlineOrderID] NVARCHAR(MAX) NULL,
    [OrderDeliveryEmail] NVARCHAR(MAX) NULL,
    [OrderDeliveryCompanyName] NVARCHAR(MAX) NULL,
    [OrderDeliveryFirstName] NVARCHAR(MAX) NULL,
    [OrderDeliveryLastName] NVARCHAR(MAX) NULL,
    [OrderDeliveryAddress1] NVARCHAR(MAX) NULL,
    [OrderDeliveryAddress2] NVARCHAR(MAX) NULL,
    [OrderDeliveryCity] NVARCHAR(MAX) NULL,
    [OrderDeliveryState] NVARCHAR(MAX) NULL,
    [OrderDeliveryCountry] NVARCHAR(MAX) NULL,
    [OrderDeliveryPostcode] NVARCHAR(MAX) NULL,
    [OrderDeliveryPhone] NVARCHAR(MAX) NULL,
    [OrderDeliveryAllowMarketing] BIT NULL
);

CREATE TABLE [OrdersDetails] (
    [OrderDetailsID] INT NULL,
    [OrderID] INT NULL,
    [ProductID] INT NULL,
    [OrderItemWeightBased] BIT NULL,
    [OrderItemType] NVARCHAR(MAX) NULL,
    [ItemUnitPrice] DECIMAL(18,4) NULL,
    [ItemQuantity] DECIMAL(18,4) NULL,
    [OrderItemWeight] DECIMAL(18,4) NULL,
    [OrderItemQuantity] DECIMAL(18,4) NULL,
    [OrderItemPieces] INT NULL,
    [ProductPick] BIT NULL,
    [PriceChangeReason] NVARCHAR(MAX) NULL,
    [OrderItemNote] NVARCHAR(MAX) NULL,
    [InPickingList] BIT NULL,
    [OrdersDetailEANCode] NVARCHAR(MAX) NULL,
    [OrderDetailPackageSize] DECIMAL(18,4) NULL,
    [OrdersDetailCartonCount] INT NULL,
    [OrdersDetailCartonPicked] INT NULL,
    [OrdersDetailLockMachine] NVARCHAR(MAX) NULL,
    [OrderItemPickInfo] NVARCHAR(MAX) NULL,
    [OrderItemStatusCode] NVARCHAR(MAX) NULL,
    [OrderItemReady] BIT NULL,
    [OrderItemCost] DECIMAL(18,4) NULL,
    [OrderItemIsProduced] BIT NULL,
    [OrdersDetailMinBBD] DATETIME NULL,
    [OrdersDetailMaxBBD] DATETIME NULL,
    [OrdersDetailBatchNo] NVARCHAR(MAX) NULL,
    [OrdersDetailLock] NVARCHAR(MAX) NULL,
    [OrdersDetailLockDate] DATETIME NULL,
    [OrdersDetailLevelUpdated] DATETIME NULL,
    [OrdersDetailLockBy] NVARCHAR(MAX) NULL,
    [OrdersDetailCredit] INT NULL
);

CREATE TABLE [OrdersInformation] (
    [OrdersInformationID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderID] INT NULL,
    [Consignee] NVARCHAR(MAX) NULL,
    [NotifyParty] NVARCHAR(MAX) NULL,
    [VesselAircraft] NVARCHAR(MAX) NULL,
    [VoyageNo] NVARCHAR(MAX) NULL,
    [PortLoading] NVARCHAR(MAX) NULL,
    [DateDeparture] DATETIME NULL,
    [PortDischarge] NVARCHAR(MAX) NULL,
    [FinalDestination] NVARCHAR(MAX) NULL,
    [Marks] NVARCHAR(MAX) NULL,
    [Country] NVARCHAR(MAX) NULL,
    [BookingNo] NVARCHAR(MAX) NULL,
    [MTCNo] NVARCHAR(MAX) NULL,
    [InterimHalalNo] NVARCHAR(MAX) NULL,
    [PalletNo] NVARCHAR(MAX) NULL
);

CREATE TABLE [OrdersLocation] (
    [OrdersLocationID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrdersLocationDescription] NVARCHAR(MAX) NULL,
    [OrdersLocationPrinterName] NVARCHAR(MAX) NULL,
    [OrdersLocationActive] BIT NULL
);

CREATE TABLE [OrderTemplates] (
    [OrderTemplateID] INT NULL,
    [CompanyID] INT NULL,
    [OrderTemplateActive] BIT NULL
);

CREATE TABLE [OrderTemplatesDetails] (
    [OrderTemplatePrice] DECIMAL(18,4) NULL,
    [OrderTemplateQty] DECIMAL(18,4) NULL,
    [OrderTemplateItemType] NVARCHAR(MAX) NULL,
    [OrderTemplateID] INT NULL,
    [ProductID] INT NULL
);

CREATE TABLE [PaymentTerms] (
    [PaymentTermID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PaymentTermCode] NVARCHAR(MAX) NULL,
    [PaymentTermDescription] NVARCHAR(MAX) NULL
);

CREATE TABLE [Product] (
    [ProductID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductPLUCode] NVARCHAR(100) NULL,
    [ProductEANBarcode] NVARCHAR(MAX) NULL,
    [ProductCustomerCode] NVARCHAR(MAX) NULL,
    [ProductDescription] NVARCHAR(MAX) NULL,
    [ProductPrice] DECIMAL(18,4) NULL,
    [ProductCost] DECIMAL(18,4) NULL,
    [PriceLvl1] DECIMAL(18,4) NULL,
    [PriceLvl2] DECIMAL(18,4) NULL,
    [PriceLvl3] DECIMAL(18,4) NULL,
    [PriceLvl4] DECIMAL(18,4) NULL,
    [PriceLvl5] DECIMAL(18,4) NULL,
    [PriceLvl6] DECIMAL(18,4) NULL,
    [PriceLvl7] DECIMAL(18,4) NULL,
    [PriceLvl8] DECIMAL(18,4) NULL,
    [PriceLvl9] DECIMAL(18,4) NULL,
    [PriceLvl10] DECIMAL(18,4) NULL,
    [PriceLvl11] DECIMAL(18,4) NULL,
    [PriceLvl12] DECIMAL(18,4) NULL,
    [PriceLvl13] DECIMAL(18,4) NULL,
    [PriceLvl14] DECIMAL(18,4) NULL,
    [PriceLvl15] DECIMAL(18,4) NULL,
    [PriceLvl16] DECIMAL(18,4) NULL,
    [PriceLvl17] DECIMAL(18,4) NULL,
    [PriceLvl18] DECIMAL(18,4) NULL,
    [PriceLvl19] DECIMAL(18,4) NULL,
    [PriceLvl20] DECIMAL(18,4) NULL,
    [ProductWeightBased] BIT NULL,
    [ProductTypeOrder] INT NULL,
    [ProductTypeID] INT NULL,
    [ProductPackagingID] INT NULL,
    [CompanyTypeID] SMALLINT NULL,
    [CyhperType] INT NULL,
    [ProductTax] BIT NULL,
    [ProductWeight] DECIMAL(18,4) NULL,
    [ProductAveWeight] DECIMAL(18,4) NULL,
    [ProductBrandName] NVARCHAR(MAX) NULL,
    [ProductCustomText1] NVARCHAR(MAX) NULL,
    [ProductCustomText2] NVARCHAR(MAX) NULL,
    [ProductCustomText3] NVARCHAR(MAX) NULL,
    [ProductCustomText4] NVARCHAR(MAX) NULL,
    [ProductCustomText5] NVARCHAR(MAX) NULL,
    [ProductMarkProduction] BIT NULL,
    [ProductOnHold] BIT NULL,
    [ProductInactive] BIT NULL,
    [fldProductCode] NVARCHAR(100) NULL,
    [fldProductEANBarcode] NVARCHAR(MAX) NULL,
    [fldProductDescription] NVARCHAR(MAX) NULL,
    [fldProductLocationID] INT NULL,
    [fldProductCategoryID] INT NULL,
    [fldPriceRetailCost] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice1] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice2] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice3] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice4] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice5] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice6] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice7] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice8] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice9] DECIMAL(18,4) NULL,
    [fldPriceRetailPrice10] DECIMAL(18,4) NULL,
    [fldProductLevel] INT NULL,
    [fldProductLevelWeight] DECIMAL(18,4) NULL,
    [fldProductPiecesDependent] NVARCHAR(MAX) NULL,
    [ProductReplacementCode1] NVARCHAR(MAX) NULL,
    [ProductReplacementCode2] NVARCHAR(MAX) NULL,
    [fldProductFixWeight] DECIMAL(18,4) NULL,
    [ProductLocationID] BIGINT NULL,
    [fldProductGeneralStatement] NVARCHAR(MAX) NULL,
    [fldProductMinWeight] DECIMAL(18,4) NULL,
    [fldProductMaxWeight] DECIMAL(18,4) NULL,
    [fldProductMSAGrade] NVARCHAR(MAX) NULL,
    [fldProductHungStyle] NVARCHAR(MAX) NULL,
    [fldMSAGrillGradeID] INT NULL,
    [fldMSACornGradeID] INT NULL,
    [fldMSARoastGradeID] INT NULL,
    [fldMSAStirFryGradeID] INT NULL,
    [fldMSASlowCookGradeID] INT NULL,
    [fldMSAThinSliceGradeID] INT NULL,
    [fldProductActive] BIT NULL,
    [fldProductEnterPieces] INT NULL,
    [fldProductPrice] DECIMAL(18,4) NULL,
    [fldProductUseExpiry] DATETIME NULL,
    [fldProductTareWeight] DECIMAL(18,4) NULL,
    [fldProductTypeID] INT NULL,
    [fldProductTax] NVARCHAR(MAX) NULL,
    [fldProductWeightBase] BIT NULL,
    [fldSpecieCode] SMALLINT NULL,
    [fldProductPackage] NVARCHAR(MAX) NULL,
    [fldProductGrade] NVARCHAR(MAX) NULL,
    [fldProductAccountingCode] NVARCHAR(MAX) NULL,
    [fldProductMinLevel] INT NULL,
    [fldProductValue] REAL NULL,
    [fldProductPieces] INT NULL,
    [fldProductMaxLevel2] NVARCHAR(MAX) NULL,
    [fldProductLastWarning] NVARCHAR(MAX) NULL,
    [fldProductTriger] NVARCHAR(MAX) NULL,
    [fldProductLastPrint] NVARCHAR(MAX) NULL,
    [fldProductLevelDays2] NVARCHAR(MAX) NULL,
    [fldProductLevelDays] INT NULL,
    [fldProductMaxLevel] INT NULL,
    [fldProductMinLevel2] NVARCHAR(MAX) NULL,
    [fldProductCounter] NVARCHAR(MAX) NULL,
    [fldProductShelfSize] NVARCHAR(MAX) NULL,
    [fldProductPicked] BIT NULL,
    [fldProductCustCode] NVARCHAR(MAX) NULL,
    [fldProductNonInventory] NVARCHAR(MAX) NULL,
    [fldProductPackets] NVARCHAR(MAX) NULL,
    [fldProductPacked] NVARCHAR(MAX) NULL,
    [fldProductNutritionAllergens] NVARCHAR(MAX) NULL,
    [fldProductNutritionIngredients] NVARCHAR(MAX) NULL,
    [fldProductNutritionPotassium] NVARCHAR(MAX) NULL,
    [fldProductNutritionSodium] NVARCHAR(MAX) NULL,
    [fldProductNutritionSugars] NVARCHAR(MAX) NULL,
    [fldProductNutritionCarbTotal] DECIMAL(18,4) NULL,
    [fldProductNutritionFat] NVARCHAR(MAX) NULL,
    [fldProductNutritionFatTotal] DECIMAL(18,4) NULL,
    [fldProductNutritionProtein] NVARCHAR(MAX) NULL,
    [fldProductNutritionEnergy] NVARCHAR(MAX) NULL,
    [fldProductNutritionSize] NVARCHAR(MAX) NULL,
    [fldProductNutritionServes] NVARCHAR(MAX) NULL,
    [fldProductPackedWeight] DECIMAL(18,4) NULL,
    [fldMSAShabuShabuGradeID] INT NULL,
    [fldMSAYakinikuGradeID] INT NULL,
    [fldProductFrozen] BIT NULL,
    [fldProductExport] NVARCHAR(MAX) NULL,
    [fldProductWarningDays] INT NULL,
    [fldProductHideReplenishment] NVARCHAR(MAX) NULL,
    [fldProductRetailReadyFixWeight] DECIMAL(18,4) NULL,
    [fldProductPickedTargetWeight] DECIMAL(18,4) NULL,
    [fldProductPickedTarget] BIT NULL,
    [fldProductRetailReadyPackage] NVARCHAR(MAX) NULL,
    [fldProductRetailReadyDescription] NVARCHAR(MAX) NULL,
    [ProductIsSynch] BIT NULL,
    [ProductSubstitute] NVARCHAR(MAX) NULL,
    [ProductAdditiona] NVARCHAR(MAX) NULL,
    [ProductAdditional] NVARCHAR(MAX) NULL,
    [ProductFamilyBarcode] NVARCHAR(MAX) NULL,
    [ProductCategory] NVARCHAR(MAX) NULL,
    [ProductCategor] NVARCHAR(MAX) NULL,
    [ProductSupplier] NVARCHAR(MAX) NULL,
    [PRODUCTEXPIR] NVARCHAR(MAX) NULL,
    [PRODUCTEXPIRY] DATETIME NULL,
    [ProductBarcode] NVARCHAR(MAX) NULL
);

CREATE TABLE [ProductException] (
    [CompanyID] INT NULL,
    [ProductID] INT NULL,
    [ExceptionPrice] DECIMAL(18,4) NULL,
    [ExceptionStartDate] DATETIME NULL,
    [ExceptionEndDate] DATETIME NULL,
    [ExceptionDateRequired] BIT NULL,
    [ExceptionActive] BIT NULL
);

CREATE TABLE [ProductPackaging] (
    [ProductPackagingID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductPackaging] NVARCHAR(MAX) NULL
);

CREATE TABLE [ProductRetail] (
    [fldProductRetailCompanyID] INT NULL,
    [fldProductRetailLevel] INT NULL,
    [ProductRetailMargin] DECIMAL(18,4) NULL,
    [ProductRetailGroup] NVARCHAR(MAX) NULL
);

CREATE TABLE [ProductRetailPricing] (
    [fldProductCode] NVARCHAR(100) NULL,
    [ProductRetailPricingLevel] INT NULL,
    [ProductRetailPricingSell] DECIMAL(18,4) NULL,
    [ProductRetailPricingCost] DECIMAL(18,4) NULL,
    [ProductRetailPricingActive] BIT NULL
);

CREATE TABLE [ProductRetailSpecial] (
    [ProductRetailSpecialID] UNIQUEIDENTIFIER NULL,
    [fldProductCode] NVARCHAR(100) NULL,
    [fldProductRetailSpecialCompanyID] INT NULL,
    [fldProductRetailSpecialStartDate] DATETIME NULL,
    [fldProductRetailSpecialEndDate] DATETIME NULL,
    [fldProductRetailSpecialPrice] DECIMAL(18,4) NULL,
    [fldProductRetailSpecialDateDependent] BIT NULL,
    [fldProductRetailSpecialActive] BIT NULL,
    [fldProductRetailSpecialCost] DECIMAL(18,4) NULL,
    [ProductRetailNormalPrice] DECIMAL(18,4) NULL,
    [ProductRetailNormalCost] DECIMAL(18,4) NULL,
    [ProductRetailSpecialPrice] DECIMAL(18,4) NULL,
    [ProductRetailSpecialCost] DECIMAL(18,4) NULL,
    [ProductRetailSpecialModified] DATETIME NULL,
    [ProductRetailDescriptionID] INT NULL
);

CREATE TABLE [ProductType] (
    [ProductTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductType] NVARCHAR(MAX) NULL,
    [fldProductTypeID] INT NULL,
    [fldProductTypeDescription] NVARCHAR(MAX) NULL,
    [fldProductTypeOrder] INT NULL,
    [fldProductTypeIsSubOp] NVARCHAR(MAX) NULL,
    [fldProductTypeActive] BIT NULL
);

CREATE TABLE [Specials] (
    [SpecialID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SpecialStartDate] DATETIME NULL,
    [SpecialEndDate] DATETIME NULL,
    [SpecialAllLevels] BIT NULL,
    [SpecialActive] BIT NULL,
    [SpecialWebOnly] BIT NULL
);

CREATE TABLE [SpecialsCompany] (
    [SpecialID] INT NULL,
    [CompanyID] INT NULL
);

CREATE TABLE [SpecialsProducts] (
    [SpecialID] INT NULL,
    [ProductID] INT NULL,
    [SpecialPrice] DECIMAL(18,4) NULL
);

CREATE TABLE [State] (
    [StateID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StateName] NVARCHAR(MAX) NULL
);

CREATE TABLE [Suburb] (
    [SuburbID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SuburbName] NVARCHAR(MAX) NULL,
    [SuburbPostcode] NVARCHAR(MAX) NULL
);

CREATE TABLE [Vehicle] (
    [CarPlate] NVARCHAR(MAX) NULL,
    [VehicleID] INT NOT NULL PRIMARY KEY,
    [VehicleModel] NVARCHAR(MAX) NULL,
    [VehicleNote] NVARCHAR(MAX) NULL,
    [VehicleInactive] BIT NULL,
    [VehicleCapacity] NVARCHAR(MAX) NULL,
    [Modified] NVARCHAR(MAX) NULL
);

CREATE TABLE [xDeliveryDays] (
    [DeliveryDaysName] NVARCHAR(MAX) NULL,
    [DeliveryDaysIsActive] BIT NULL
);

CREATE TABLE [xScanLog] (
    [ScanLogReceived] INT NULL,
    [ScanLogBarcode] NVARCHAR(MAX) NULL,
    [ScanLogID] UNIQUEIDENTIFIER NULL,
    [ScanLogDispatched] NVARCHAR(MAX) NULL,
    [ScanLogValidated] DATETIME NULL,
    [OrderID] INT NULL,
    [ScanLogDate] DATETIME NULL,
    [ScanLogMachine] NVARCHAR(MAX) NULL,
    [ProductCode] NVARCHAR(MAX) NULL,
    [fldTransactionID] BIGINT NULL,
    [ProductQty] DECIMAL(18,4) NULL,
    [ProductWgt] DECIMAL(18,4) NULL,
    [ScanLogGroup] UNIQUEIDENTIFIER NULL,
    [ScanLogGroupID] DECIMAL(18,4) NULL,
    [ScanLogExpDate] DATETIME NULL,
    [fldSubOperationID] BIGINT NULL
);

CREATE TABLE [ProductLocation] (
    [ProductLocationID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductLocationDescription] NVARCHAR(MAX) NULL,
    [ProductLocationActive] BIT NULL
);
