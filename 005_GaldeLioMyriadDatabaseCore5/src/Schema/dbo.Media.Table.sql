-- Media items: MediaId is given by the code (an UPDATE that matches no row becomes an INSERT with the same MediaId).
-- Timings and lengths are in seconds; the two indexes are those the 5.00001 and 5.00035 upgrades add.
-- Not pinned by the code: ItemDescription nvarchar(max), DisplayAs/DisplayBy/OutCue nvarchar(255), Location nvarchar(1024) (as
-- OriginalMediaLocation), Loops nvarchar(max) (JSON), BackColor/TextColor nvarchar(50) (a colour's text), dates datetime.
IF OBJECT_ID(N'[dbo].[Media]', N'U') IS NULL
BEGIN
    CREATE TABLE [dbo].[Media] (
        [MediaId] int NOT NULL,
        [ExternalReference] nvarchar(250) NULL,
        [ContentType] int NULL,
        [ItemType] int NULL,
        [IsSweeper] bit NULL,
        [ItemTitleId] int NULL,
        [ItemDescription] nvarchar(max) NULL,
        [DisplayAs] nvarchar(255) NULL,
        [DisplayBy] nvarchar(255) NULL,
        [Location] nvarchar(1024) NULL,
        [CreatedDateUtc] datetime NULL,
        [LastModifiedDateUtc] datetime NULL,
        [ItemStatus] int NULL,
        [ItemStatusReference] nvarchar(1024) NULL,
        [StartDateUtc] datetime NULL,
        [EndDateUtc] datetime NULL,
        [Length] float NULL,
        [MediaStart] float NULL,
        [IntroStart] float NULL,
        [IntroMiddle] float NULL,
        [IntroEnd] float NULL,
        [HookStart] float NULL,
        [HookEnd] float NULL,
        [Loops] nvarchar(max) NULL,
        [ExtroStart] float NULL,
        [MediaEnd] float NULL,
        [TimeStretchOption] int NULL,
        [MediaStartMediaId] int NULL,
        [IntroStartMediaId] int NULL,
        [IntroMiddleMediaId] int NULL,
        [IntroEndMediaId] int NULL,
        [HookStartMediaId] int NULL,
        [HookEndMediaId] int NULL,
        [ExtroStartMediaId] int NULL,
        [MediaEndMediaId] int NULL,
        [OutCue] nvarchar(255) NULL,
        [Ending] int NULL,
        [BackColor] nvarchar(50) NULL,
        [TextColor] nvarchar(50) NULL,
        [BoundItemMediaId] int NULL,
        [BoundItemPosition] int NULL,
        [FirstReleaseYear] smallint NULL,
        [AlbumId] int NULL,
        [DeleteDateUtc] datetime NULL,
        [OriginalMediaLocation] nvarchar(1024) NULL,
        [Revision] int NULL,
        [Guid] uniqueidentifier NULL,
        CONSTRAINT [PK_Media] PRIMARY KEY CLUSTERED ([MediaId])
    );
    CREATE NONCLUSTERED INDEX [IX_MediaContentItem] ON [dbo].[Media] ([MediaId], [ContentType], [ItemType]);
    CREATE NONCLUSTERED INDEX [IX_MediaExternalRef] ON [dbo].[Media] ([MediaId], [ExternalReference]);
END
