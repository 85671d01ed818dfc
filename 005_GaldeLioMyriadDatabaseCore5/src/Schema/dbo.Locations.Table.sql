-- Computers that use the database: LocationId comes from the identity (INSERT ... SELECT SCOPE_IDENTITY()).
-- Not pinned by the code: LocationName and NetworkName nvarchar(255), IPAddresses nvarchar(max), LastUsedUtc datetime (set by GETUTCDATE()).
IF OBJECT_ID(N'[dbo].[Locations]', N'U') IS NULL
CREATE TABLE [dbo].[Locations] (
    [LocationId] int IDENTITY(1,1) NOT NULL,
    [LocationName] nvarchar(255) NULL,
    [NetworkName] nvarchar(255) NULL,
    [ConnectionAddressOverride] nvarchar(250) NULL,
    [SoftwareType] int NULL,
    [ApplicationVersion] nvarchar(250) NULL,
    [SmartTransferMode] int NULL,
    [VisibilityFlags] int NULL,
    [IPAddresses] nvarchar(max) NULL,
    [LegacyComputerId] int NULL,
    [LastUsedUtc] datetime NULL,
    [LiveRoomID] nvarchar(250) NULL,
    [LiveStudioKey] nvarchar(250) NULL,
    CONSTRAINT [PK_Locations] PRIMARY KEY CLUSTERED ([LocationId])
);
