-- A station log: [dbo].[Log] is station 0's; OpenDatabaseAsync makes each playout station's Log<n> from this script by
-- replacing every "Log]" with "Log<n>]" and "_Log_" with "_Log<n>_", so names below keep those forms (and nothing else does).
-- Reference is the identity key; the indexes are those of the 5.00012 upgrade, AddLogMediaStartDateIndex.sql and AddLogIdsIndex.sql.
-- Types follow the parameters MyriadLog gives; times and lengths are in seconds.
IF OBJECT_ID(N'[dbo].[Log]', N'U') IS NULL
BEGIN
    CREATE TABLE [dbo].[Log] (
        [Reference] int IDENTITY(1,1) NOT NULL,
        [StationId] int NOT NULL,
        [SequenceBase] int NOT NULL,
        [SequenceIndex] int NOT NULL,
        [ItemType] int NULL,
        [ItemStatus] int NULL,
        [ItemFlags] int NULL,
        [OriginalItemFlags] int NULL,
        [CreatedDateUtc] datetime NULL,
        [LastModifiedDateUtc] datetime NULL,
        [EstimatedStartDateUtc] datetime2 NULL,
        [PlayingLocation] int NULL,
        [PlayingState] int NULL,
        [PlayedDateUtc] datetime2 NULL,
        [PlayedLength] float NULL,
        [PlayedLocation] int NULL,
        [ReferenceDateUtc] datetime2 NULL,
        [ReferenceLength] float NULL,
        [ActualLength] float NULL,
        [ItemReference] nvarchar(255) NULL,
        [ExtSchedulerReference] nvarchar(255) NULL,
        [MediaId] int NULL,
        [MediaExternalReference] nvarchar(255) NULL,
        [ItemNumber] int NULL,
        [ItemTitle] nvarchar(255) NULL,
        [ItemTitleId] int NULL,
        [ArtistName1] nvarchar(255) NULL,
        [ArtistId1] int NULL,
        [ArtistName2] nvarchar(255) NULL,
        [ArtistId2] int NULL,
        [ArtistName3] nvarchar(255) NULL,
        [ArtistId3] int NULL,
        [AlbumTitle] nvarchar(255) NULL,
        [AlbumId] int NULL,
        [ChainType] int NULL,
        [Information1] real NULL,
        [Information2] real NULL,
        [Information3] real NULL,
        [Information4] real NULL,
        [Information5] real NULL,
        [Information6] real NULL,
        [InformationString1] nvarchar(255) NULL,
        [InformationString2] nvarchar(255) NULL,
        [InformationString3] nvarchar(255) NULL,
        [InformationString4] nvarchar(255) NULL,
        [InformationString5] nvarchar(255) NULL,
        [InformationString6] nvarchar(255) NULL,
        [SchedulerSettings] nvarchar(max) NULL,
        [StartOffset] float NULL,
        [ExtroOffset] float NULL,
        [VolumePoints] varchar(4096) NULL,
        [EndTriggers] varchar(4096) NULL,
        [AutoTrimMode] int NULL,
        [AutoTrim] float NULL,
        [AutoTrimPlayRate] float NULL,
        [LastEditLocationId] int NULL,
        [LastMajorEditAction] int NULL,
        [FailureCode] int NULL,
        CONSTRAINT [PK_Log_Reference] PRIMARY KEY CLUSTERED ([Reference])
    );
    CREATE UNIQUE NONCLUSTERED INDEX [IX_Log_UniqueSequence] ON [dbo].[Log] ([StationId], [SequenceBase], [SequenceIndex]) INCLUDE ([Reference]);
    CREATE NONCLUSTERED INDEX [IX_Log_MediaStartDate] ON [dbo].[Log] ([MediaId], [EstimatedStartDateUtc]);
    CREATE NONCLUSTERED INDEX [IX_Log_ItemTitleId] ON [dbo].[Log] ([ItemTitleId], [EstimatedStartDateUtc]);
    CREATE NONCLUSTERED INDEX [IX_Log_AlbumId] ON [dbo].[Log] ([AlbumId], [EstimatedStartDateUtc]);
END
