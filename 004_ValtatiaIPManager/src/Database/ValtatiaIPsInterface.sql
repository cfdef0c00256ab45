-- Valtatia IPs Interface database (SQL Server): the tables the desktop program and the service read
-- and write. Run it once on an empty database; it drops and recreates every table.

DROP TABLE IF EXISTS [WOServiceDetails];
DROP TABLE IF EXISTS [WOServices];
DROP TABLE IF EXISTS [WorkOrders];
DROP TABLE IF EXISTS [PurchaseOrders];
DROP TABLE IF EXISTS [Items];
DROP TABLE IF EXISTS [Bays];
DROP TABLE IF EXISTS [Stores];

CREATE TABLE [Items] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ItemGroup] nvarchar(50) NULL,
    [ItemNumber] nvarchar(50) NULL,
    [ItemDescription] nvarchar(255) NULL,
    [BasePrice] decimal(18, 4) NULL,
    [Price] decimal(18, 4) NULL
);

CREATE TABLE [WorkOrders] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [AutoID] bigint NULL,
    [PurchaseOrderNo] nvarchar(50) NULL,
    [WorkOrderNo] nvarchar(50) NULL,
    [AssetCode] nvarchar(50) NULL,
    [EntityCode] nvarchar(20) NULL,
    [AccountNumber] nvarchar(50) NULL,
    [BayName] nvarchar(50) NULL,
    [IsUploaded] bit NULL,
    [IsExported] bit NULL,
    [IsActive] bit NULL,
    [IsPartsRequest] bit NULL,
    [DateInvoiced] datetime NULL,
    [DateCreated] datetime NULL,
    [DateUploaded] datetime NULL,
    [DateExported] datetime NULL
);

CREATE TABLE [WOServices] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [WorkOrderID] uniqueidentifier NOT NULL,
    [ServiceCode] nvarchar(50) NULL
);

CREATE TABLE [WOServiceDetails] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [WOServiceID] uniqueidentifier NULL,
    [ItemID] uniqueidentifier NULL,
    [ItemNumber] nvarchar(50) NULL,
    [ItemDescription] nvarchar(255) NULL,
    [Qty] decimal(18, 4) NULL,
    [DateCreated] datetime NULL
);

CREATE TABLE [PurchaseOrders] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PurchaseOrderNo] nvarchar(50) NULL,
    [EntityCode] nvarchar(20) NULL,
    [DailyLimit] decimal(18, 4) NULL,
    [Comment] nvarchar(255) NULL,
    [IsOverSpendApproved] bit NULL,
    [IsHidden] bit NULL,
    [IsActive] bit NULL,
    [DateCreated] datetime NULL,
    [DateApproved] datetime NULL
);

CREATE TABLE [Bays] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [BayName] nvarchar(50) NULL,
    [EntityCode] nvarchar(20) NULL
);

CREATE TABLE [Stores] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NULL,
    [EntityCode] nvarchar(20) NULL,
    [RivetCode] nvarchar(50) NULL
);
