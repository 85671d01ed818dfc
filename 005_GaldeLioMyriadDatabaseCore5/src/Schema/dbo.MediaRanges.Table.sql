-- Media Id ranges and the item type each holds: deleted and rewritten as a whole, read ordered by StartId.
IF OBJECT_ID(N'[dbo].[MediaRanges]', N'U') IS NULL
CREATE TABLE [dbo].[MediaRanges] (
    [StartId] int NULL,
    [EndId] int NULL,
    [ItemType] int NULL,
    [IsSweeper] bit NULL,
    [Settings] nvarchar(max) NULL
);
