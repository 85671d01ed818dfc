-- A station's connections (encoders, servers ...): rewritten as a whole per station, so no key of its own.
-- Not pinned by the code: ComputerAddress and Description nvarchar(255), Settings nvarchar(max).
IF OBJECT_ID(N'[dbo].[StationConnections]', N'U') IS NULL
CREATE TABLE [dbo].[StationConnections] (
    [StationId] int NULL,
    [ConnectionType] int NULL,
    [ConnectionNumber] int NULL,
    [ComputerAddress] nvarchar(255) NULL,
    [ComputerPort] int NULL,
    [Description] nvarchar(255) NULL,
    [IsEnabled] bit NULL,
    [Settings] nvarchar(max) NULL
);
