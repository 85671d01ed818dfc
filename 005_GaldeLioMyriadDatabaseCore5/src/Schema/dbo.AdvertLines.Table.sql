-- Advert booking lines: Reference comes from the identity; a media item may have several lines per station,
-- so the clustered index on MediaId and StationId is not unique (see ChangeAdvertLinesIndexToClustered.sql).
-- The copy code reads the dates, flags and TailMediaId without a NULL check, so they are NOT NULL (0 means no tail).
-- Not pinned by the code: StartDateUtc and EndDateUtc datetime, Settings nvarchar(max) (JSON).
IF OBJECT_ID(N'[dbo].[AdvertLines]', N'U') IS NULL
BEGIN
    CREATE TABLE [dbo].[AdvertLines] (
        [Reference] int IDENTITY(1,1) NOT NULL,
        [MediaId] int NOT NULL,
        [StationId] int NOT NULL,
        [StartDateUtc] datetime NOT NULL,
        [EndDateUtc] datetime NOT NULL,
        [Settings] nvarchar(max) NULL,
        [AllowContactCollisions] bit NOT NULL,
        [AllowAdvertCollisions] bit NOT NULL,
        [TailMediaId] int NOT NULL,
        CONSTRAINT [PK_AdvertLines] PRIMARY KEY NONCLUSTERED ([Reference])
    );
    CREATE CLUSTERED INDEX [IX_AdvertLines] ON [dbo].[AdvertLines] ([MediaId], [StationId]);
END
