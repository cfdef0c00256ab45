-- Stocktake database of the Valtatia Stocktake Manager: the three tables its data classes
-- (clsDbBranches, clsDbItemPickings, clsDbItemPickingDetails) read and write. Keys are
-- uniqueidentifier values made by the client (Guid.NewGuid); nothing is generated here.
-- Run once against an empty database, e.g. sqlcmd -S <server> -d Stocktake -i Stocktake.sql

CREATE TABLE [Branches] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NULL,
    [IsActive] bit NULL
);

CREATE TABLE [ItemPickings] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Reference] nvarchar(50) NULL,
    [BranchName] nvarchar(100) NULL,
    [Comment] nvarchar(255) NULL,
    [IsActive] bit NULL,
    [DateCreated] datetime NULL
);

CREATE TABLE [ItemPickingDetails] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ItemPickingID] uniqueidentifier NULL,
    [ItemCode] nvarchar(50) NULL,
    [ItemBarcode] nvarchar(100) NULL,
    [ItemSerialNo] nvarchar(50) NULL,
    [Qty] decimal(18, 4) NULL,
    [DateCreated] datetime NULL
);
