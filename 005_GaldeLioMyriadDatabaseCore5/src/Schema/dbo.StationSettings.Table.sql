-- Per-station settings: one row per StationId and Item, the value in StringValue or NumericValue.
-- Not pinned by the code: Item nvarchar(255).
IF OBJECT_ID(N'[dbo].[StationSettings]', N'U') IS NULL
CREATE TABLE [dbo].[StationSettings] (
    [StationId] int NOT NULL,
    [Item] nvarchar(255) NOT NULL,
    [StringValue] nvarchar(max) NULL,
    [NumericValue] float NULL,
    CONSTRAINT [PK_StationSettings] PRIMARY KEY CLUSTERED ([StationId], [Item])
);
