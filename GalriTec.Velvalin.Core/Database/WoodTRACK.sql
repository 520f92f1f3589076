-- WoodTRACK database: the tables, functions and procedure that the core service's SQL names.
CREATE TABLE [dbo].[KDM_MODU_MASTER] (
    [KDM_STATION] nvarchar(50) NOT NULL PRIMARY KEY,
    [KDM_LOC_TYPE] nvarchar(50) NULL,
    [KDM_DESC] nvarchar(150) NULL,
    [KDM_CR_DATE] datetime NULL,
    [KDM_AKEY] nvarchar(100) NULL,
    [KDM_IPADDR] nvarchar(50) NULL,
    [KDM_AUTH_TOKEN] nvarchar(100) NULL,
    [KDM_TIMESTAMP] datetime NULL,
    [KDM_LKEY] nvarchar(1000) NULL
)
GO
CREATE TABLE [dbo].[TABLE_MASTER] (
    [TM_RECORD_ID] int NOT NULL,
    [TM_TABLE_NAME] nvarchar(50) NULL,
    [TM_TABLE_ENTRY] nvarchar(50) NULL,
    [TM_DESC] nvarchar(150) NULL,
    [TM_STATUS] nvarchar(10) NULL,
    [TM_TIMESTAMP] datetime NULL
)
GO
CREATE TABLE [dbo].[ObservationLog] (
    [RecId] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ObservationTime] datetime NOT NULL,
    [Observation] nvarchar(500) NULL
)
GO
CREATE TABLE [dbo].[EvermarkLabels] (
    [LabelNum] nvarchar(50) NOT NULL,
    [ItemCode] nvarchar(100) NULL,
    [ProductSize] nvarchar(50) NULL,
    [LF] nvarchar(50) NULL,
    [BF] nvarchar(50) NULL,
    [PC] nvarchar(50) NULL,
    [Lengths] nvarchar(50) NULL,
    [Width] nvarchar(50) NULL,
    [Species] nvarchar(50) NULL,
    [Grade] nvarchar(50) NULL,
    [Thickness] nvarchar(50) NULL,
    [Type] nvarchar(50) NULL,
    [Vendor] nvarchar(50) NULL,
    [WorkCenter] nvarchar(50) NULL,
    [CountedBy] nvarchar(50) NULL,
    [Ply] nvarchar(50) NULL,
    [Cap] nvarchar(50) NULL,
    [Fill] nvarchar(50) NULL,
    [NumOfFill] nvarchar(50) NULL,
    [DateField] datetime NULL,
    [Direction] nvarchar(50) NULL,
    [MachineCenter] nvarchar(50) NULL,
    [MachineID] nvarchar(50) NULL,
    [UMCost] float NULL,
    [TotalMaterialCostBF] float NULL,
    [TotalMaterialCostLF] float NULL
)
GO
CREATE TABLE [dbo].[EvermarkLabelFGDetails] (
    [LabelNum] nvarchar(50) NOT NULL,
    [Length] nvarchar(50) NULL,
    [Pieces] nvarchar(50) NULL,
    [LF] nvarchar(50) NULL
)
GO
CREATE TABLE [dbo].[UnitMaster] (
    [RecId] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProdRun] nvarchar(50) NULL,
    [InboundUnit] nvarchar(50) NOT NULL,
    [OutboundUnit] nvarchar(50) NOT NULL,
    [UMCost] float NULL,
    [TotalMaterialCost] float NULL,
    [CountedBy] nvarchar(50) NULL,
    [UnusedMaterialAmt] int NULL,
    [MaterialUM] nvarchar(50) NULL,
    [ItemCode] nvarchar(100) NULL,
    [Lengths] int NULL,
    [OutputProcess] nvarchar(50) NULL,
    [Vendor] nvarchar(50) NULL,
    [PO_Nbr] nvarchar(50) NULL,
    [TimeStamp] datetime NULL
)
GO
CREATE TABLE [dbo].[SageUnitMaster] (
    [RecId] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LotSerial] nvarchar(50) NOT NULL,
    [PurchaseOrderNo] nvarchar(50) NULL,
    [UnitOfMeasure] nvarchar(50) NULL,
    [UnitCost] decimal(18,4) NULL,
    [VendorNo] nvarchar(50) NULL,
    [ItemCode] nvarchar(100) NULL,
    [LotQtyReceived] decimal(18,4) NULL,
    [ProcessDateTime] datetime NULL,
    [Thickness] nvarchar(50) NULL,
    [Species] nvarchar(50) NULL,
    [Grade] nvarchar(50) NULL
)
GO
CREATE TABLE [dbo].[ProductionRunMaster] (
    [RecId] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProdRun] nvarchar(50) NULL,
    [MachineId] nvarchar(100) NULL,
    [MachineCenter] nvarchar(100) NULL,
    [StationName] nvarchar(50) NULL,
    [InboundUnits] nvarchar(4000) NULL,
    [OutboundUnits] nvarchar(4000) NULL,
    [UserName] nvarchar(50) NULL,
    [OpenDate] datetime NULL,
    [CloseDate] datetime NULL,
    [Status] nvarchar(50) NULL,
    [InputMaterial] nvarchar(100) NULL,
    [OutputMaterial] nvarchar(100) NULL,
    [SavedInboundUnits] nvarchar(4000) NULL,
    [SavedOutboundUnits] nvarchar(4000) NULL,
    [MaterialUM] nvarchar(50) NULL,
    [ProductSize] nvarchar(100) NULL,
    [TimeStamp] datetime NULL
)
GO
CREATE TABLE [dbo].[MachineCenterFieldRequirements] (
    [RecordID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MachineCenter] nvarchar(100) NOT NULL,
    [MachineIdRequired] bit NOT NULL DEFAULT 0,
    [RunNumberRequired] bit NOT NULL DEFAULT 0,
    [StartTimeRequired] bit NOT NULL DEFAULT 0,
    [EndTimeRequired] bit NOT NULL DEFAULT 0,
    [ThicknessRequired] bit NOT NULL DEFAULT 0,
    [SpeciesRequired] bit NOT NULL DEFAULT 0,
    [GradeRequired] bit NOT NULL DEFAULT 0,
    [InputQuantityUnit] nvarchar(50) NULL,
    [OutputQuantityUnit] nvarchar(50) NULL,
    [GlueUpRatioRequired] bit NOT NULL DEFAULT 0,
    [OutputProductRequired] bit NOT NULL DEFAULT 0,
    [YieldRequired] bit NOT NULL DEFAULT 0,
    [Comment] nvarchar(500) NULL,
    [WidthRequired] bit NOT NULL DEFAULT 0,
    [ItemCodes] nvarchar(1000) NULL
)
GO
CREATE FUNCTION [dbo].[GetUnitMastersForProductionRun] (@prodRunId bigint)
RETURNS TABLE
AS
RETURN (SELECT * FROM [dbo].[UnitMaster] WHERE [InboundUnit] = CAST(@prodRunId AS nvarchar(50)))
GO
CREATE FUNCTION [dbo].[GetUnitMastersForProductionRunRange] (@prodRunId bigint, @lastProdRunId bigint)
RETURNS TABLE
AS
RETURN (SELECT * FROM [dbo].[UnitMaster] WHERE [InboundUnit] = CAST(@prodRunId AS nvarchar(50)) AND [OutboundUnit] = CAST(@lastProdRunId AS nvarchar(50)))
GO
CREATE FUNCTION [dbo].[GetUnitMastersForDateRange] (@beginTimestamp datetime, @endTimestamp datetime)
RETURNS TABLE
AS
RETURN (SELECT * FROM [dbo].[UnitMaster] WHERE [TimeStamp] >= @beginTimestamp AND [TimeStamp] <= @endTimestamp)
GO
CREATE FUNCTION [dbo].[GetSageUnitMasters] (@LotSerial nvarchar(50))
RETURNS TABLE
AS
RETURN (SELECT * FROM [dbo].[SageUnitMaster] WHERE [LotSerial] = @LotSerial)
GO
CREATE PROCEDURE [dbo].[SaveProductionRun]
    @prodRun nvarchar(50), @machineID nvarchar(100), @machineCenter nvarchar(100), @stationName nvarchar(50),
    @inboundUnits nvarchar(4000), @outboundUnits nvarchar(4000), @username nvarchar(50),
    @openDate datetime, @closeDate datetime, @ProdRunStatus nvarchar(50), @InputMaterial nvarchar(100),
    @OutputMaterial nvarchar(100), @SavedInboundUnits nvarchar(4000), @SavedOutboundUnits nvarchar(4000),
    @UnusedMaterialAmt nvarchar(50), @ProductSize nvarchar(100), @TimeStamp datetime
AS
BEGIN
    INSERT INTO [dbo].[ProductionRunMaster] ([ProdRun], [MachineId], [MachineCenter], [StationName], [InboundUnits],
        [OutboundUnits], [UserName], [OpenDate], [CloseDate], [Status], [InputMaterial], [OutputMaterial],
        [SavedInboundUnits], [SavedOutboundUnits], [MaterialUM], [ProductSize], [TimeStamp])
    VALUES (@prodRun, @machineID, @machineCenter, @stationName, @inboundUnits, @outboundUnits, @username,
        @openDate, @closeDate, @ProdRunStatus, @InputMaterial, @OutputMaterial, @SavedInboundUnits,
        @SavedOutboundUnits, @UnusedMaterialAmt, @ProductSize, @TimeStamp)
END
GO
