-- Play history, one row per play: Reference is the identity key; lengths are in seconds (EndDateTimeUtc and PlayRate are the 5.00051 columns).
-- Not pinned by the code: TitleOverride, MyriadLoginName and ExtSchedulerReference nvarchar(255), HardwareState nvarchar(max).
IF OBJECT_ID(N'[dbo].[PlayLogs]', N'U') IS NULL
CREATE TABLE [dbo].[PlayLogs] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [StationID] int NULL,
    [StartDateTimeUtc] datetime2 NULL,
    [EndDateTimeUtc] datetime2 NULL,
    [MediaLength] float NULL,
    [PlayRate] float NULL,
    [PlayedDuration] float NULL,
    [MediaId] int NULL,
    [ItemTitleId] int NULL,
    [FirstArtistId] int NULL,
    [TitleOverride] nvarchar(255) NULL,
    [ContentType] int NULL,
    [ItemType] int NULL,
    [PlayedLocationId] int NULL,
    [MyriadLoginName] nvarchar(255) NULL,
    [OnAirMode] int NULL,
    [PreviewMode] bit NULL,
    [PlayMode] int NULL,
    [SegmentType] int NULL,
    [ListMode] bit NULL,
    [PlayerNumber] int NULL,
    [PositionIndex] int NULL,
    [LogReference] int NULL,
    [ExtSchedulerReference] nvarchar(255) NULL,
    [HardwareState] nvarchar(max) NULL,
    CONSTRAINT [PK_PlayLogs] PRIMARY KEY CLUSTERED ([Reference])
);
