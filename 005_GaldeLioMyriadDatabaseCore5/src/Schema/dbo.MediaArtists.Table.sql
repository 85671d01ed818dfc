-- The artists of a media item in order (ArtistIndex from 1): rewritten as a whole per item.
IF OBJECT_ID(N'[dbo].[MediaArtists]', N'U') IS NULL
CREATE TABLE [dbo].[MediaArtists] (
    [MediaId] int NULL,
    [ArtistId] int NULL,
    [ArtistIndex] smallint NULL
);
