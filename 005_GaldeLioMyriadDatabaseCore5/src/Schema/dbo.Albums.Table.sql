-- Album titles: AlbumId comes from the identity; the code writes at most 250 characters.
IF OBJECT_ID(N'[dbo].[Albums]', N'U') IS NULL
CREATE TABLE [dbo].[Albums] (
    [AlbumId] int IDENTITY(1,1) NOT NULL,
    [AlbumTitle] nvarchar(250) NULL,
    CONSTRAINT [PK_Albums] PRIMARY KEY CLUSTERED ([AlbumId])
);
