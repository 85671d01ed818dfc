-- Attribute types and their descriptions, filled by CheckAttributeTypesTable.
-- Not pinned by the code: Description nvarchar(255).
IF OBJECT_ID(N'[dbo].[AttributeTypes]', N'U') IS NULL
CREATE TABLE [dbo].[AttributeTypes] (
    [AttributeType] int NOT NULL,
    [Description] nvarchar(255) NULL,
    CONSTRAINT [PK_AttributeTypes] PRIMARY KEY CLUSTERED ([AttributeType])
);
