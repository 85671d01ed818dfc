-- External information per artist and type: updated, else inserted, on ArtistId and ExternalInfoType.
-- Not pinned by the code: Information nvarchar(max).
IF OBJECT_ID(N'[dbo].[ArtistsExternalInfo]', N'U') IS NULL
CREATE TABLE [dbo].[ArtistsExternalInfo] (
    [ArtistId] int NOT NULL,
    [ExternalInfoType] int NOT NULL,
    [Information] nvarchar(max) NULL,
    CONSTRAINT [PK_ArtistsExternalInfo] PRIMARY KEY CLUSTERED ([ArtistId], [ExternalInfoType])
);
