-- Custom field types and their descriptions, filled by CheckMediaCustomFieldTypesTable.
-- Not pinned by the code: Description nvarchar(255).
IF OBJECT_ID(N'[dbo].[MediaCustomFieldTypes]', N'U') IS NULL
CREATE TABLE [dbo].[MediaCustomFieldTypes] (
    [FieldType] int NOT NULL,
    [Description] nvarchar(255) NULL,
    CONSTRAINT [PK_MediaCustomFieldTypes] PRIMARY KEY CLUSTERED ([FieldType])
);
