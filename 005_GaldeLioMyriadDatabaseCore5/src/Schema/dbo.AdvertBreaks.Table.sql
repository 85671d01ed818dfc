-- Advert breaks per station and break time, cleared by date range when log hours are removed.
-- AdvertBreaks.Storage reads and writes every column (MyriadLog deletes by StationId and ReferenceDateUtc): Reference is the
-- identity key, and Settings nvarchar(max) holds the rest of a break (its adverts, from which its duration comes) as JSON.
IF OBJECT_ID(N'[dbo].[AdvertBreaks]', N'U') IS NULL
CREATE TABLE [dbo].[AdvertBreaks] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [StationId] int NULL,
    [ReferenceDateUtc] datetime NULL,
    [Settings] nvarchar(max) NULL,
    CONSTRAINT [PK_AdvertBreaks] PRIMARY KEY CLUSTERED ([Reference])
);
