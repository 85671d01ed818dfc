-- Extra information rows per media item (related items, commands ...): Reference is the identity key.
-- Not pinned by the code: StringValue nvarchar(max).
IF OBJECT_ID(N'[dbo].[MediaInfos]', N'U') IS NULL
CREATE TABLE [dbo].[MediaInfos] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [MediaId] int NULL,
    [InfoType] int NULL,
    [InfoIndex] int NULL,
    [InfoState] int NULL,
    [Value] int NULL,
    [StringValue] nvarchar(max) NULL,
    CONSTRAINT [PK_MediaInfos] PRIMARY KEY CLUSTERED ([Reference])
);
