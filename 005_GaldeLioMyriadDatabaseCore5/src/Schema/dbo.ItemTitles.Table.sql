-- Item titles: ItemTitleId comes from the identity; the code writes at most 250 characters.
IF OBJECT_ID(N'[dbo].[ItemTitles]', N'U') IS NULL
CREATE TABLE [dbo].[ItemTitles] (
    [ItemTitleId] int IDENTITY(1,1) NOT NULL,
    [ItemTitle] nvarchar(250) NULL,
    CONSTRAINT [PK_ItemTitles] PRIMARY KEY CLUSTERED ([ItemTitleId])
);
