-- PCS (production) database of the PCS Mobile system, in plain T-SQL: one CREATE TABLE per table.
-- Tables and columns are those the code reads and writes on the PCS connection: 006's generated classes
-- (CONFIG, EmailQueue, EmailQueueAttachments, xDebugLog), 003's PCSDBProduct and SMSPricings (PCS side), and the
-- mobile app's (005) SQL on SQLConnectionString. Types follow how the code reads each column and the parameter
-- types it sends; IDENTITY keys are those whose rows are inserted without the key (SCOPE_IDENTITY, OUTPUT INSERTED,
-- SET IDENTITY_INSERT). Left out on purpose: the column 005 adds itself at run time (TRANSACTION.NonTraceableNote)
-- and the tables it creates when missing (MobileMenuTab, MobileMenuItem).
-- Tables the PCS and SMS code both name (Product, ProductType, ProductRetail*, Vehicle) hold the columns of both.
-- Delivery (PCS: [DELIVERY], fld* columns) and ProductLocation (PCS: bin numbers by product; SMS: the picking
-- locations) are separate tables in each database. SynchronisedFile/SynchronisedFileException are 003's
-- FileSyncManager's (desktop PCS program).

CREATE TABLE [Batch] (
    [fldBatchNo] BIGINT NULL,
    [fldBatchID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldBatchDate] DATETIME NULL,
    [fldBatchDescription] NVARCHAR(MAX) NULL,
    [fldBatchComment] NVARCHAR(MAX) NULL,
    [fldBatchService] BIT NULL,
    [fldSpecieCode] SMALLINT NULL,
    [fldBatchCount] INT NULL,
    [fldBatchWeight] MONEY NULL,
    [fldBatchProcessed] BIT NULL,
    [fldBatchFreight] MONEY NULL,
    [fldBatchLocationID] BIGINT NULL,
    [fldBatchColour] INT NULL,
    [fldBatchActive] BIT NULL,
    [fldBatchOperator] NVARCHAR(MAX) NULL,
    [fldBatchOverheads] DECIMAL(18,4) NULL,
    [BatchProductCode] NVARCHAR(MAX) NULL
);

CREATE TABLE [BatchBuildProducts] (
    [BatchBuildDate] DATETIME NULL,
    [fldBatchNo] BIGINT NULL,
    [fldBatchProductTemplateID] INT NULL
);

CREATE TABLE [BatchDetails] (
    [fldBatchDetailsID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldKillNumber] BIGINT NULL,
    [fldBatchID] BIGINT NULL,
    [fldSizeID] BIGINT NULL,
    [fldBatchDetailsWeight] MONEY NULL,
    [fldBatchDetailsDate] DATETIME NULL,
    [fldBatchDetailsPrice] DECIMAL(18,4) NULL,
    [fldBatchDetailsKillFee] DECIMAL(18,4) NULL,
    [fldBatchDetailsBoningFee] DECIMAL(18,4) NULL,
    [fldBatchDetailsHideRabate] DECIMAL(18,4) NULL,
    [fldBatchDetailsOffalCharge] DECIMAL(18,4) NULL,
    [BatchDetailsStatus] NVARCHAR(MAX) NULL,
    [BatchDetailsHotWgt] DECIMAL(18,4) NULL,
    [fldBatchDetailsNote] NVARCHAR(MAX) NULL
);

CREATE TABLE [BatchProductTemplate] (
    [fldBatchProductTemplateID] INT NOT NULL PRIMARY KEY,
    [fldBatchProductTemplateName] NVARCHAR(MAX) NULL,
    [fldBatchProductTemplateActive] BIT NULL,
    [fldBatchProductTemplateProductCode] NVARCHAR(MAX) NULL,
    [BatchProductTemplateButtonOrder] INT NULL,
    [BatchProductTemplateTotal] DECIMAL(18,4) NULL,
    [BatchProductTemplatePerKilo] NVARCHAR(MAX) NULL
);

CREATE TABLE [BatchProductTemplateItems] (
    [fldBatchProductTemplateID] INT NULL,
    [fldProductCode] NVARCHAR(MAX) NULL,
    [fldBatchProductTemplateDetailsID] INT NULL,
    [fldBatchProductTemplateQuantity] DECIMAL(18,4) NULL,
    [fldBatchProductTemplateWeight] DECIMAL(18,4) NULL,
    [BatchProductTemplateWaste] NVARCHAR(MAX) NULL
);

CREATE TABLE [BONINGENTRY] (
    [fldOperatorCode] SMALLINT NULL,
    [fldBoningEntryBodyNumber] INT NULL,
    [fldBoningEntryWeight] DECIMAL(18,4) NULL,
    [fldBoningEntrySize] NVARCHAR(MAX) NULL
);

CREATE TABLE [Bucket] (
    [BucketNo] NVARCHAR(MAX) NULL,
    [BucketDescription] NVARCHAR(MAX) NULL
);

CREATE TABLE [BucketPallet] (
    [BucketPalletID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [BucketNo] NVARCHAR(MAX) NULL,
    [PalletID] BIGINT NULL,
    [BucketPalletDate] DATE NULL
);

CREATE TABLE [CartonDetails] (
    [CartonID] BIGINT NULL,
    [PaketID] BIGINT NULL,
    [CartonDate] DATETIME NULL,
    [Operator] INT NULL,
    [Machine] NVARCHAR(MAX) NULL,
    [ProductCode] NVARCHAR(MAX) NULL,
    [CartonCurrentQuantity] INT NULL,
    [CartonCurrentWeight] DECIMAL(18,4) NULL,
    [CartonTotalQuantity] INT NULL,
    [CartonTotalWeight] DECIMAL(18,4) NULL,
    [CartonExpDate] DATETIME NULL
);

CREATE TABLE [Chiller] (
    [ChillerDescription] NVARCHAR(MAX) NULL,
    [ChillerRefID] INT NULL,
    [ChillerCode] NVARCHAR(MAX) NULL,
    [ChillerActive] BIT NULL,
    [ChillerID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY
);

CREATE TABLE [CONFIG] (
    [fldConfigKey] VARCHAR(100) NOT NULL PRIMARY KEY,
    [fldConfigValue] VARCHAR(MAX) NULL,
    [ConfigDescription] NVARCHAR(MAX) NULL
);

CREATE TABLE [DELIVERYITEMS] (
    [fldKillNumber] BIGINT NULL,
    [fldProductDeliveryQty] SMALLMONEY NULL,
    [fldDeliveryWeight] MONEY NULL,
    [fldDeliveryID] BIGINT NULL,
    [ID] INT NULL,
    [fldTransactionID] BIGINT NULL,
    [fldSide] NVARCHAR(MAX) NULL,
    [fldDeliveryPrice] MONEY NULL
);

CREATE TABLE [EmailQueue] (
    [EmailQueueID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [EmailQueueFrom] NVARCHAR(MAX) NOT NULL DEFAULT '',
    [EmailQueueTo] NVARCHAR(MAX) NOT NULL DEFAULT '',
    [EmailQueueSubject] NVARCHAR(MAX) NOT NULL DEFAULT '',
    [EmailQueueBody] NVARCHAR(MAX) NOT NULL DEFAULT '',
    [EmailQueueSubmitedUtc] DATETIME2(7) NOT NULL DEFAULT GETUTCDATE(),
    [EmailQueueReadyToSend] BIT NOT NULL DEFAULT 0,
    [EmailQueueSendTries] INT NOT NULL DEFAULT 0,
    [EmailQueueSentUtc] DATETIME2(7) NULL,
    [EmailQueueError] NVARCHAR(MAX) NULL
);

CREATE TABLE [EmailQueueAttachments] (
    [EmailQueueAttachmentID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [EmailQueueID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID(),
    [EmailQueueAttachmentContentID] VARCHAR(MAX) NULL,
    [EmailQueueAttachmentFileName] NVARCHAR(MAX) NULL,
    [EmailQueueAttachmentMimeType] VARCHAR(MAX) NOT NULL DEFAULT '',
    [EmailQueueAttachmentContent] VARBINARY(MAX) NOT NULL DEFAULT 0
);

CREATE TABLE [GRADE] (
    [fldGradeCode] NVARCHAR(MAX) NULL,
    [fldSpecieCode] SMALLINT NULL
);

CREATE TABLE [Kill] (
    [fldKillNumber] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldRFID] NVARCHAR(MAX) NULL,
    [fldBodyNo] INT NULL,
    [fldKillDate] DATETIME NULL,
    [fldKillNote] NVARCHAR(MAX) NULL,
    [fldKillWeight] MONEY NULL,
    [fldKillRightSideWeight] MONEY NULL,
    [fldKillLeftSideWeight] MONEY NULL,
    [fldMSABoningGroup] NVARCHAR(MAX) NULL,
    [fldKillNLISNo] NVARCHAR(MAX) NULL,
    [fldKillFatScore] SMALLINT NULL,
    [fldOperatorCode] SMALLINT NULL,
    [fldKillNLISExported] BIT NULL,
    [fldGradeCode] NVARCHAR(MAX) NULL,
    [fldBruiseRight] NVARCHAR(MAX) NULL,
    [fldBruiseLeft] NVARCHAR(MAX) NULL,
    [fldMSAOSS] SMALLINT NULL,
    [fldMSAFatDist] BIT NULL,
    [fldMSAHumpHeight] SMALLINT NULL,
    [fldMSADNABarcode] NVARCHAR(MAX) NULL,
    [fldMSAMeatColour] NVARCHAR(MAX) NULL,
    [fldMSAPHU] MONEY NULL,
    [fldMSAAUSMB] MONEY NULL,
    [fldMSAMB] INT NULL,
    [fldKillTrim] INT NULL,
    [fldKillDentition] INT NULL,
    [fldPriceAdjust] MONEY NULL,
    [fldMuscleScore] NVARCHAR(MAX) NULL,
    [fldLotID] BIGINT NULL,
    [fldEarTag] NVARCHAR(MAX) NULL,
    [fldKillNLISUploadNo] NVARCHAR(MAX) NULL,
    [fldKillLeftCondemedReason] NVARCHAR(MAX) NULL,
    [fldKillLeftCondemed] NVARCHAR(MAX) NULL,
    [fldKillRightCondemedReason] NVARCHAR(MAX) NULL,
    [fldKillRightCondemed] NVARCHAR(MAX) NULL,
    [fldKillTailtag] NVARCHAR(MAX) NULL,
    [fldKillTareWeight] MONEY NULL,
    [fldKillDataModified] BIT NULL,
    [fldMSAGradeCode] SMALLINT NULL,
    [fldMSARib] SMALLINT NULL,
    [fldMSARibFat] SMALLINT NULL,
    [fldMSAEMA] SMALLINT NULL,
    [fldMSAFatColour] SMALLINT NULL,
    [fldMSALoinTemp] MONEY NULL,
    [fldMSAGrader] NVARCHAR(MAX) NULL,
    [fldKillSex] NVARCHAR(MAX) NULL,
    [fldMSAChainNo] INT NULL,
    [fldMSAHidePullerDamage] INT NULL,
    [fldMSAFailMisc] INT NULL,
    [fldMSAButtShape] NVARCHAR(MAX) NULL,
    [fldMSAWeightClass] INT NULL,
    [fldMSAIndex] INT NULL,
    [fldMSAFatClass] NVARCHAR(MAX) NULL,
    [fldKillDamageNote] NVARCHAR(MAX) NULL,
    [fldKillDestinationID] BIGINT NULL,
    [fldKillStampHalal] NVARCHAR(MAX) NULL,
    [fldKillStampAA] NVARCHAR(MAX) NULL,
    [fldKillGroupCode] NVARCHAR(MAX) NULL,
    [fldKillLiveWgt] DECIMAL(18,4) NULL,
    [KillRFIDRight] NVARCHAR(MAX) NULL,
    [KillRFIDLeft] NVARCHAR(MAX) NULL,
    [KillNoStartValue] BIGINT NULL
);

CREATE TABLE [KillDestination] (
    [fldKillDestinationID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldKillDestinationCode] NVARCHAR(MAX) NULL,
    [fldKillDestinationName] NVARCHAR(MAX) NULL,
    [fldKillDestinationAddress] NVARCHAR(MAX) NULL,
    [fldKillDestinationCity] NVARCHAR(MAX) NULL,
    [fldKillDestinationState] NVARCHAR(MAX) NULL,
    [fldKillDestinationPostcode] NVARCHAR(MAX) NULL,
    [fldKillDestinationTel] NVARCHAR(MAX) NULL,
    [fldKillDestinationActive] BIT NULL,
    [fldKillDestinationFax] NVARCHAR(MAX) NULL,
    [fldKillDestinationEmail] NVARCHAR(MAX) NULL,
    [fldKillDestinationWeb] NVARCHAR(MAX) NULL,
    [fldKillDestinationABN] NVARCHAR(MAX) NULL,
    [fldKillDestinationContact1] NVARCHAR(MAX) NULL,
    [fldKillDestinationContact2] NVARCHAR(MAX) NULL
);

CREATE TABLE [KillSkinning] (
    [KillSkinningID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [KillSkinningDateTime] DATETIME NULL,
    [KillSkinningCarcassTag] NVARCHAR(MAX) NULL,
    [KillSkinningChillerCode] NVARCHAR(MAX) NULL,
    [KillSkinningShooterID] NVARCHAR(MAX) NULL,
    [KillSkinningRunNo] NVARCHAR(MAX) NULL,
    [KillSkinningUCID] NVARCHAR(MAX) NULL,
    [KillSkinningSpecie] NVARCHAR(MAX) NULL
);

CREATE TABLE [Log] (
    [fldLogDateTime] DATETIME NULL,
    [fldOperatorCode] SMALLINT NULL,
    [fldLogDescription] NVARCHAR(MAX) NULL,
    [fldLogTypeID] INT NULL,
    [fldLogID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY
);

CREATE TABLE [LogType] (
    [fldLogTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldLogTypeDescription] NVARCHAR(MAX) NULL,
    [fldLogTypeActive] BIT NULL
);

CREATE TABLE [LOT] (
    [fldMSAHungMethod] NVARCHAR(MAX) NULL,
    [fldMSAHGPStatus] NVARCHAR(MAX) NULL,
    [fldMSABreedPerc] NVARCHAR(MAX) NULL,
    [fldMSAMilkFedVealer] NVARCHAR(MAX) NULL,
    [fldMSARinseFlush] NVARCHAR(MAX) NULL,
    [fldMSASaleyard] NVARCHAR(MAX) NULL,
    [fldLotNumber] INT NULL,
    [fldDate] DATETIME NULL,
    [fldLotID] BIGINT NOT NULL PRIMARY KEY
);

CREATE TABLE [MobileLabelPrinters] (
    [Enabled] BIT NULL,
    [MobileLabelPrinterID] INT NULL,
    [Name] NVARCHAR(MAX) NULL,
    [Description] NVARCHAR(MAX) NULL,
    [WindowsName] NVARCHAR(MAX) NULL,
    [Notes] NVARCHAR(MAX) NULL
);

CREATE TABLE [MobileLabelPrintJobs] (
    [MobileLabelPrinterID] INT NULL,
    [MobileLabelTypeID] INT NULL,
    [PrimaryKey] NVARCHAR(MAX) NULL,
    [CreatedDate] DATETIME NULL,
    [Copies] INT NULL,
    [XMLData] NVARCHAR(MAX) NULL,
    [MobileLabelPrintJobID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrintedDate] DATETIME NULL,
    [PrintError] NVARCHAR(MAX) NULL
);

CREATE TABLE [MobileLabelTypes] (
    [Enabled] BIT NULL,
    [MobileLabelTypeID] INT NULL,
    [LabelName] NVARCHAR(MAX) NULL
);

CREATE TABLE [OPERATOR] (
    [fldOperatorCode] SMALLINT NULL,
    [fldOperatorName] NVARCHAR(MAX) NULL,
    [fldOperatorPassword] NVARCHAR(MAX) NULL,
    [fldOperatorMSAGraderCode] NVARCHAR(MAX) NULL,
    [fldOperatorMaster] NVARCHAR(MAX) NULL,
    [fldOperatorActive] BIT NULL
);

CREATE TABLE [Order] (
    [SupplierCode] NVARCHAR(MAX) NULL,
    [OrderDate] DATETIME NULL,
    [OrderRequiredDate] DATETIME NULL,
    [OrderID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    [OrderTemperature] DECIMAL(18,4) NULL,
    [OrderIsHalal] BIT NULL,
    [OrderInvoiceNumber] NVARCHAR(MAX) NULL,
    [OrderCondition] BIT NULL,
    [OrderIsCompleted] BIT NULL,
    [OrderIsInactive] BIT NULL,
    [OrderShipTo2] NVARCHAR(MAX) NULL,
    [OrderShipTo1] NVARCHAR(MAX) NULL,
    [OrderReceivedDate] DATETIME NULL,
    [OperatorCode] SMALLINT NULL,
    [OrderNote] NVARCHAR(MAX) NULL,
    [OrderIsExported] BIT NULL,
    [OrderIsLocked] BIT NULL,
    [OrderLockDatetime] DATETIME NULL,
    [OrderNumber] NVARCHAR(MAX) NULL,
    [OrderBillTo] NVARCHAR(MAX) NULL,
    [OrderShipTo] NVARCHAR(MAX) NULL,
    [OrderShippingCost] DECIMAL(18,4) NULL,
    [OrderOtherCost] DECIMAL(18,4) NULL,
    [OrderInternalNote] NVARCHAR(MAX) NULL,
    [OrderShipTo3] NVARCHAR(MAX) NULL,
    [OrderIsCollect] BIT NULL,
    [OrderIsCredit] BIT NULL,
    [OrderParentID] UNIQUEIDENTIFIER NULL,
    [OrderBatchDescription] NVARCHAR(MAX) NULL,
    [OrderBatchComment] NVARCHAR(MAX) NULL,
    [OrderIsNoPO] NVARCHAR(MAX) NULL,
    [OrderIsSent] BIT NULL,
    [OrderLocation] BIGINT NULL
);

CREATE TABLE [OrderDetail] (
    [OrderID] UNIQUEIDENTIFIER NULL,
    [ProductCode] NVARCHAR(MAX) NULL,
    [OrderDetailID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    [OrderDetailsUnitPrice] DECIMAL(18,4) NULL,
    [OrderDetailsQTY] DECIMAL(18,4) NULL,
    [OrderDetailsQTYReceived] DECIMAL(18,4) NULL,
    [OrderDetailsQTYWeightReceived] DECIMAL(18,4) NULL,
    [OrderDetailsItemType] NVARCHAR(MAX) NULL,
    [OrderDetailsItemWeightBase] BIT NULL,
    [OrderDetailComplete] BIT NULL,
    [SaleOrderID] INT NULL,
    [OrderDetailTempurature] NVARCHAR(MAX) NULL,
    [BatchID] BIGINT NULL,
    [OrderDetailDate] DATETIME NULL,
    [OrderDetailsItemNote] NVARCHAR(MAX) NULL,
    [OrderDetailsItemPicked] BIT NULL,
    [OrderDetailsItemTax] BIT NULL,
    [OrderDetailCommitted] BIT NULL,
    [OrderDetailIsAveCalc] BIT NULL,
    [OrderDetailEstUnit] DECIMAL(18,4) NULL,
    [OrderDetailUpdatePrice] BIT NULL
);

CREATE TABLE [OrderTemplate] (
    [OrderTemplateSupplierCode] NVARCHAR(MAX) NULL,
    [OrderTemplateProductCode] NVARCHAR(MAX) NULL,
    [OrderTemplateQtyWgt] DECIMAL(18,4) NULL,
    [OrderTemplateItemWeightBase] BIT NULL,
    [OrderTemplateDisplayOrder] INT NULL,
    [OrderTemplateName] NVARCHAR(MAX) NULL,
    [OrderTemplateUnitPrice] DECIMAL(18,4) NULL,
    [OrderTemplateEstUnit] DECIMAL(18,4) NULL,
    [OrderTemplateNote] NVARCHAR(MAX) NULL,
    [OrderTemplateID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    [OrderTemplateItemType] NVARCHAR(MAX) NULL
);

CREATE TABLE [PACKAGE] (
    [fldPackageActive] BIT NULL,
    [fldPackageDescription] NVARCHAR(MAX) NULL,
    [fldPackageCode] NVARCHAR(MAX) NULL
);

CREATE TABLE [PALLET] (
    [fldPalletLocationID] BIGINT NULL,
    [fldPalletID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldPalletQuantity] FLOAT NULL,
    [fldPalletWeight] DECIMAL(18,4) NULL,
    [fldPalletState] BIT NULL,
    [fldPalletDateTime] DATETIME NULL,
    [fldOperatorCode] SMALLINT NULL,
    [fldPalletNote] NVARCHAR(MAX) NULL,
    [fldPalletProductCode] NVARCHAR(MAX) NULL,
    [fldPalletProductDescription] NVARCHAR(MAX) NULL,
    [fldPalletCompleted] BIT NULL,
    [fldPalletBayCode] NVARCHAR(MAX) NULL,
    [PalletInStorageEnable] BIT NULL,
    [PalletInStorageDate] DATETIME NULL,
    [PalletOuStorageEnable] BIT NULL,
    [PalletOutStorageDate] DATETIME NULL,
    [fldPalletUsedBy] DATETIME NULL,
    [PalletTotalQty] DECIMAL(18,4) NULL,
    [PalletTotalWgt] DECIMAL(18,4) NULL,
    [PalletPackOnDate] DATETIME NULL,
    [fldPalletBatchNo] NVARCHAR(MAX) NULL
);

CREATE TABLE [PalletDetails] (
    [fldPalletCartonSold] BIT NULL,
    [fldTransactionID] BIGINT NULL,
    [fldPalletID] BIGINT NULL,
    [PalletDetailDatetime] DATETIME NULL,
    [PalletDetailNote] NVARCHAR(MAX) NULL
);

CREATE TABLE [PalletLocation] (
    [fldPalletLocationID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldPalletLocationDescription] NVARCHAR(MAX) NULL,
    [fldPalletLocationLabel] NVARCHAR(MAX) NULL,
    [fldPalletLocationSite] NVARCHAR(MAX) NULL,
    [fldPalletLocationActive] BIT NULL
);

CREATE TABLE [PalletRemote] (
    [PalletRemoteProductCode] NVARCHAR(MAX) NULL,
    [PalletRemoteSerial] NVARCHAR(MAX) NULL,
    [PalletRemoteDate] DATETIME NULL,
    [PalletRemoteExpDate] DATETIME NULL,
    [PalletRemotePalletID] INT NULL,
    [PalletRemoteSupplierCode] NVARCHAR(MAX) NULL,
    [PalletRemoteWeight] DECIMAL(18,4) NULL,
    [PalletRemoteID] BIGINT NOT NULL PRIMARY KEY,
    [PalletRemotePieces] INT NULL,
    [PalletRemoteExternalSerial] NVARCHAR(MAX) NULL
);

CREATE TABLE [PrintedLabel] (
    [PrintedLabelSerial] BIT NULL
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
    [ProductExceptio] NVARCHAR(MAX) NULL,
    [ProductException] NVARCHAR(MAX) NULL,
    [ProductFamilyBarcode] NVARCHAR(MAX) NULL
);

CREATE TABLE [ProductAdditional] (
    [ProductCode] NVARCHAR(100) NULL,
    [ProductDefaultLocationID] INT NULL,
    [ProductIsContainer] NVARCHAR(MAX) NULL,
    [ProductTraceble] BIT NULL
);

CREATE TABLE [ProductBarcodes] (
    [fldProductCode] NVARCHAR(MAX) NULL,
    [fldProductAltBarcodes] NVARCHAR(MAX) NULL,
    [fldProductAltSupplier] NVARCHAR(MAX) NULL,
    [fldProductAltSupplierCode] NVARCHAR(MAX) NULL,
    [fldProductSupplierPrice] DECIMAL(18,4) NULL
);

CREATE TABLE [ProductCategory] (
    [fldProductCategoryID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldProductCategoryDescription] NVARCHAR(MAX) NULL,
    [fldProductCategoryActive] BIT NULL,
    [ProductCategorySortOrder] INT NULL,
    [ProductCategoryDescription] NVARCHAR(MAX) NULL,
    [ProductID] INT NULL,
    [ProductCategoryActive] BIT NULL,
    [fldProductCategoryGroup] NVARCHAR(MAX) NULL
);

CREATE TABLE [ProductExpiry] (
    [fldProductCode] NVARCHAR(MAX) NULL,
    [fldProductFresh] NVARCHAR(MAX) NULL,
    [fldPackageCode] NVARCHAR(MAX) NULL,
    [fldProductBestBeforeOffset] NVARCHAR(MAX) NULL
);

CREATE TABLE [ProductLocation] (
    [fldProductLocationID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldProductLocationDescription] NVARCHAR(MAX) NULL,
    [fldPalletLocationID] BIGINT NULL,
    [fldProductLocationActive] BIT NULL,
    [fldProductCode] NVARCHAR(100) NULL,
    [BinNo] NVARCHAR(MAX) NULL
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

CREATE TABLE [ProductSubstitute] (
    [ProductSubstituteID] INT NOT NULL PRIMARY KEY,
    [ProductID] INT NULL,
    [SubstituteOrder] INT NULL,
    [SubstituteID] INT NULL,
    [ProductSubstituteActive] BIT NULL,
    [Created] NVARCHAR(MAX) NULL,
    [Modified] NVARCHAR(MAX) NULL
);

CREATE TABLE [ProductSuppliers] (
    [ProductSuppliersIsActive] BIT NULL,
    [fldProductCode] NVARCHAR(MAX) NULL,
    [fldSupplierCode] NVARCHAR(MAX) NULL,
    [ProductSuppliersOrder] INT NULL,
    [ProductSuppliersCode] NVARCHAR(MAX) NULL,
    [ProductSuppliersID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY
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

CREATE TABLE [ReceiveOrder] (
    [ReceiveOrderSerial] NVARCHAR(MAX) NULL,
    [ProductCode] NVARCHAR(MAX) NULL,
    [OrderID] UNIQUEIDENTIFIER NULL,
    [ReceiveOrderDate] DATETIME NULL,
    [ReceiveOrderQty] DECIMAL(18,4) NULL,
    [ReceiveOrderWeight] DECIMAL(18,4) NULL,
    [ReceiveOrderBatchNumber] NVARCHAR(MAX) NULL,
    [ReceiveOrderUsedBy] DATETIME NULL,
    [ReceiveOrderType] NVARCHAR(MAX) NULL,
    [ReceiveOrderNote] NVARCHAR(MAX) NULL,
    [ReceiveOrderID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY
);

CREATE TABLE [Size] (
    [fldSizeID] BIGINT NOT NULL PRIMARY KEY,
    [fldSizeDescription] NVARCHAR(MAX) NULL,
    [fldSizeActive] BIT NULL,
    [fldSizeValue] DECIMAL(18,4) NULL
);

CREATE TABLE [SkipBin] (
    [SkipBinNo] NVARCHAR(MAX) NULL,
    [SkipBinDescription] NVARCHAR(MAX) NULL
);

CREATE TABLE [SkipBinPallet] (
    [SkipBinPalletID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [SkipBinNo] NVARCHAR(MAX) NULL,
    [PalletID] BIGINT NULL,
    [SkipBinPalletDate] DATE NULL
);

CREATE TABLE [SPECIE] (
    [fldSpecieDescription] NVARCHAR(MAX) NULL,
    [fldSpecieCode] SMALLINT NULL,
    [fldSpecieActive] BIT NULL
);

CREATE TABLE [STOCKTAKE] (
    [fldStockTakeProductDescription] NVARCHAR(MAX) NULL,
    [fldStockTakeProductPackage] NVARCHAR(MAX) NULL,
    [fldStockTakeProductWeight] DECIMAL(18,4) NULL,
    [fldStockTakeProductQty] DECIMAL(18,4) NULL,
    [fldStockTakeProductCode] NVARCHAR(MAX) NULL,
    [fldStockTakeProductBarCode] NVARCHAR(MAX) NULL,
    [fldStockTakeGrade] NVARCHAR(MAX) NULL,
    [fldStockTakeBBD] DATETIME NULL,
    [fldStockTakeEAN] BIGINT NULL,
    [fldStockTakeDate] DATETIME NULL,
    [fldStockTakeLocationID] BIGINT NULL,
    [StockTakeScannedCode] NVARCHAR(MAX) NULL,
    [fldStockTakeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeCommit] NVARCHAR(MAX) NULL,
    [StocktakeCommitDateTime] DATETIME NULL,
    [fldStockTakeSerial] BIGINT NULL,
    [fldStockTakeProductPrice] DECIMAL(18,4) NULL,
    [fldStockTakeProductType] NVARCHAR(MAX) NULL,
    [fldStockTakeProductSpecie] NVARCHAR(MAX) NULL,
    [fldStockTakeProductQtyCurrent] INT NULL,
    [fldStockTakeProductWeightCurrent] DECIMAL(18,4) NULL,
    [StockTakeNote] NVARCHAR(MAX) NULL
);

CREATE TABLE [StockTakeLocation] (
    [fldStockTakeLocationID] BIGINT NOT NULL PRIMARY KEY,
    [fldStockTakeLocationDescription] NVARCHAR(MAX) NULL
);

CREATE TABLE [StockTransfer] (
    [StockTransferID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    [PalletID] BIGINT NULL,
    [StockTransferDate] DATE NULL,
    [FromPalletLocationID] BIGINT NULL,
    [Processed] BIT NULL,
    [GroupingID] UNIQUEIDENTIFIER NULL,
    [TransferID] UNIQUEIDENTIFIER NULL,
    [SalesOrderNo] NVARCHAR(MAX) NULL,
    [fldStockTakeLocationID] BIGINT NULL,
    [fldTransactionID] BIGINT NULL,
    [StockTransferType] NVARCHAR(MAX) NULL,
    [StockTransferComplete] BIT NULL,
    [StockTransferBatchNote] NVARCHAR(MAX) NULL,
    [PurchaseOrderNo] NVARCHAR(MAX) NULL
);

CREATE TABLE [SubOperation] (
    [fldSubOperationID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldSubOperationTransactionID] BIGINT NULL,
    [fldProductTypeID] INT NULL,
    [fldSubOperationWeight] DECIMAL(18,4) NULL,
    [fldSubOperationCount] INT NULL,
    [fldOperatorCode] SMALLINT NULL,
    [fldSubOperationProductEAN] NVARCHAR(MAX) NULL,
    [fldSubOperationProcessed] NVARCHAR(MAX) NULL,
    [SubOperationMachineName] NVARCHAR(MAX) NULL,
    [fldSubOperationProductCode] NVARCHAR(MAX) NULL,
    [fldSubOperationDate] DATETIME NULL
);

CREATE TABLE [Supplier] (
    [fldSupplierName] NVARCHAR(MAX) NULL,
    [fldSupplierCode] NVARCHAR(MAX) NULL,
    [fldSupplierActive] BIT NULL
);

CREATE TABLE [TRANSACTION] (
    [fldTransactionID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldProductCode] NVARCHAR(MAX) NULL,
    [fldTransactionOrderID] INT NULL,
    [fldTransactionNetWeight] DECIMAL(18,4) NULL,
    [fldTransactionSold] BIT NULL,
    [fldExternalSerial] NVARCHAR(MAX) NULL,
    [fldTransactionExpiryDate] DATETIME NULL,
    [fldTransactionDateTime] DATETIME NULL,
    [fldTransactionPieces] INT NULL,
    [fldTrasnactionNote] NVARCHAR(MAX) NULL,
    [fldTransactionStateID] BIGINT NULL,
    [fldTransactionDeliveryValidatedDeliveryID] INT NULL,
    [fldTransactionSubOp] NVARCHAR(MAX) NULL,
    [fldTransactionCarton] BIT NULL,
    [fldTransactionCustomer] NVARCHAR(MAX) NULL,
    [fldTransactionPrice] MONEY NULL,
    [fldProductEAN] BIGINT NULL,
    [fldTransactionDeliveryValidatedDate] DATETIME NULL,
    [fldTransactionSupplier] NVARCHAR(MAX) NULL,
    [fldGradeCode] NVARCHAR(MAX) NULL,
    [fldTransactionFresh] BIT NULL,
    [fldPackageCode] NVARCHAR(MAX) NULL,
    [fldTransactionExpiryOffset] INT NULL,
    [fldTransactionExport] BIT NULL,
    [fldOperatorCode] SMALLINT NULL,
    [fldTransactionPC] NVARCHAR(MAX) NULL,
    [fldBatchID] BIGINT NULL,
    [fldTransactionTareWeight] MONEY NULL,
    [fldTrasnactionMark] BIT NULL,
    [fldTransactionDeliveryValidatedOrderID] INT NULL,
    [fldTransactionDeliveryTemp] NUMERIC(18,2) NULL,
    [fldTransactionPickedDateTime] DATETIME NULL,
    [fldTransactionPickedDevice] NVARCHAR(MAX) NULL,
    [fldTransactionPickedOperatorCode] INT NULL,
    [StockQty] INT NULL,
    [StockConsumed] DECIMAL(18,4) NULL
);

CREATE TABLE [TransactionAdditional] (
    [fldTransactionID] BIGINT NULL,
    [fldPalletLocationID] BIGINT NULL,
    [ModifiedDateTime] DATETIME NULL,
    [CreatedDateTime] DATETIME NULL,
    [TransactionAdditionalID] UNIQUEIDENTIFIER NOT NULL DEFAULT NEWID() PRIMARY KEY,
    [fldPreviousLocationID] NUMERIC(18,0) NULL,
    [fldOperatorCode] INT NULL,
    [TransactionAdditionalGroup] UNIQUEIDENTIFIER NULL,
    [TransactionAdditionalStatus] NVARCHAR(50) NULL
);

CREATE TABLE [TransactionLnk] (
    [TransactionLnkID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [TransactionLnkFrom] NVARCHAR(MAX) NULL,
    [TransactionLnkTo] NVARCHAR(MAX) NULL,
    [TransactionLnkMachine] NVARCHAR(MAX) NULL,
    [TransactionLnkCreated] NVARCHAR(MAX) NULL
);

CREATE TABLE [TransactionPC] (
    [fldTransactionPCActive] BIT NULL,
    [fldTransactionPC] NVARCHAR(MAX) NULL,
    [TransactionPCOverideLock] NVARCHAR(MAX) NULL,
    [fldTransactionPCName] NVARCHAR(MAX) NULL,
    [fldTransactionPCIsRequestPC] NVARCHAR(MAX) NULL,
    [TransactionPCOrderPickingAdjustLevel] INT NULL,
    [ApplicationVersion] NVARCHAR(MAX) NULL,
    [fldTransactionPCDefaultSite] NVARCHAR(MAX) NULL,
    [TransactionPCEnableOnSplitScreen] BIT NULL
);

CREATE TABLE [TRANSACTIONSTATE] (
    [fldTransactionStateID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldTransactionStateDescription] NVARCHAR(MAX) NULL,
    [fldTransactionStateActive] BIT NULL
);

CREATE TABLE [Transfer] (
    [SalesOrderNumber] INT NULL,
    [TransferID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [TransferDate] DATETIME NULL,
    [ProductCode] NVARCHAR(MAX) NULL,
    [TransferFromLocation] NVARCHAR(MAX) NULL,
    [TransferToLocation] NVARCHAR(MAX) NULL,
    [TransferRequestQty] DECIMAL(18,4) NULL,
    [TransferPickedQty] DECIMAL(18,4) NULL,
    [TransferExportedQty] DECIMAL(18,4) NULL,
    [TransferCompleted] BIT NULL,
    [TransferExported] BIT NULL
);

CREATE TABLE [UnitMeasure] (
    [fldUnitMeasure] NVARCHAR(MAX) NULL,
    [fldUnitMeasureActive] BIT NULL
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

CREATE TABLE [xAbbreviatedType] (
    [AbbreviatedTypeID] INT NULL,
    [FullString] NVARCHAR(MAX) NULL,
    [AbbreviatedString] NVARCHAR(MAX) NULL,
    [AbbreviatedType] NVARCHAR(MAX) NULL
);

CREATE TABLE [xDBSynch] (
    [DBSynchSiteName] BIT NULL,
    [DBSynchIsRemote] BIT NULL,
    [DBSynchIsActive] BIT NULL
);

CREATE TABLE [xDebugLog] (
    [DebugLogID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    [DebugLogDate] DATETIME NULL,
    [DebugLogForm] NVARCHAR(MAX) NULL,
    [DebugLogFunction] NVARCHAR(MAX) NULL,
    [DebugLogErrorMessage] NVARCHAR(MAX) NULL,
    [DebugLogMachineName] NVARCHAR(MAX) NULL
);

CREATE TABLE [xLocalConfig] (
    [LocalConfigID] UNIQUEIDENTIFIER NULL,
    [LocalConfigKey] NVARCHAR(MAX) NULL,
    [LocalConfigValue] NVARCHAR(MAX) NULL,
    [LocalConfigDescription] NVARCHAR(MAX) NULL,
    [LocalConfigMachine] NVARCHAR(MAX) NULL,
    [EmployeeID] INT NULL,
    [LocalConfigGroup] NVARCHAR(MAX) NULL
);

CREATE TABLE [xStock] (
    [ProductCode] NVARCHAR(MAX) NULL,
    [StockID] UNIQUEIDENTIFIER NULL,
    [StockDate] DATETIME NULL,
    [StockReceivedDate] DATETIME NULL,
    [StockPurchaseOrderNumber] NVARCHAR(MAX) NULL,
    [StockBatch] NVARCHAR(MAX) NULL,
    [StockQty] INT NULL,
    [StockWeight] DECIMAL(18,4) NULL,
    [StockQtyUsed] DECIMAL(18,4) NULL,
    [StockWeightUsed] DECIMAL(18,4) NULL,
    [StockScannedCode] NVARCHAR(MAX) NULL
);

CREATE TABLE [xStockTransactions] (
    [StockTransactionsID] UNIQUEIDENTIFIER NULL,
    [StockID] UNIQUEIDENTIFIER NULL,
    [StockTransactionDate] DATETIME NULL,
    [StockTransactionQty] DECIMAL(18,4) NULL,
    [StockTransactionWgt] DECIMAL(18,4) NULL,
    [StockTransactionNewBatch] NVARCHAR(MAX) NULL,
    [BatchProductTemplateDetailsID] DECIMAL(18,4) NULL,
    [StockTransactionBatchQty] DECIMAL(18,4) NULL,
    [StockTransactionBatchWgt] DECIMAL(18,4) NULL,
    [BatchProductTemplateID] DECIMAL(18,4) NULL
);

CREATE TABLE [DELIVERY] (
    [fldDeliveryID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldDeliveryTruckRegNo] NVARCHAR(MAX) NULL,
    [fldOperatorCode] SMALLINT NULL,
    [fldCustomerID] BIGINT NULL,
    [fldDeliveryNote] NVARCHAR(MAX) NULL,
    [fldDeliveryDespatchDate] DATETIME NULL
);

CREATE TABLE [SynchronisedFile] (
    [FileName] NVARCHAR(260) NOT NULL PRIMARY KEY,
    [Type] NVARCHAR(50) NULL,
    [SourcePath] NVARCHAR(MAX) NULL,
    [FileHash] NVARCHAR(MAX) NULL
);

CREATE TABLE [SynchronisedFileException] (
    [FileName] NVARCHAR(260) NOT NULL,
    [HostName] NVARCHAR(100) NOT NULL,
    [FileHash] NVARCHAR(MAX) NULL
);

CREATE TABLE [DeliveryDestination] (
    [DeliveryDestinationID] BIGINT NOT NULL PRIMARY KEY,
    [DeliveryDestinationName] NVARCHAR(MAX) NULL
);

CREATE TABLE [DeliveryPallet] (
    [DeliveryID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [VehicleName] NVARCHAR(MAX) NULL,
    [PalletID] BIGINT NULL,
    [DeliveryDate] DATE NULL,
    [DeliveryDestinationID] BIGINT NULL
);

CREATE TABLE [xScanLog] (
    [ScanLogReceived] INT NULL,
    [ScanLogBarcode] NVARCHAR(MAX) NULL,
    [ScanLogID] UNIQUEIDENTIFIER NULL,
    [ScanLogDispatched] NVARCHAR(MAX) NULL,
    [ScanLogValidated] INT NULL,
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
