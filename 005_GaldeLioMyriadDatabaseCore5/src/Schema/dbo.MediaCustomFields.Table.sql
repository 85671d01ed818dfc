-- Custom field values of a media item: rewritten as a whole per item.
-- Not pinned by the code: FieldValue nvarchar(max).
IF OBJECT_ID(N'[dbo].[MediaCustomFields]', N'U') IS NULL
CREATE TABLE [dbo].[MediaCustomFields] (
    [MediaId] int NULL,
    [FieldType] int NULL,
    [FieldValue] nvarchar(max) NULL
);
