-- A station's attributes (categories, genders, eras ...): written insert-or-update on the four key columns.
-- Not pinned by the code: Description nvarchar(255), Aliases nvarchar(max), BackColor nvarchar(50) (a colour's text, e.g. #FF0000A0).
IF OBJECT_ID(N'[dbo].[StationAttributes]', N'U') IS NULL
CREATE TABLE [dbo].[StationAttributes] (
    [StationId] int NOT NULL,
    [ItemType] int NOT NULL,
    [AttributeType] int NOT NULL,
    [AttributeNumber] int NOT NULL,
    [Description] nvarchar(255) NULL,
    [Aliases] nvarchar(max) NULL,
    [BackColor] nvarchar(50) NULL,
    CONSTRAINT [PK_StationAttributes] PRIMARY KEY CLUSTERED ([StationId], [ItemType], [AttributeType], [AttributeNumber])
);
