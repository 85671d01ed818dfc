-- Artist names: ArtistId comes from the identity; the code writes at most 250 characters. Verified is the 5.00022 column.
IF OBJECT_ID(N'[dbo].[Artists]', N'U') IS NULL
CREATE TABLE [dbo].[Artists] (
    [ArtistId] int IDENTITY(1,1) NOT NULL,
    [ArtistName] nvarchar(250) NULL,
    [Verified] int NULL,
    CONSTRAINT [PK_Artists] PRIMARY KEY CLUSTERED ([ArtistId])
);
