-- External information types and their descriptions, filled by CheckExternalInfoTypesTable.
-- Not pinned by the code: Description nvarchar(255).
IF OBJECT_ID(N'[dbo].[ExternalInfoTypes]', N'U') IS NULL
CREATE TABLE [dbo].[ExternalInfoTypes] (
    [ExternalInfoType] int NOT NULL,
    [Description] nvarchar(255) NULL,
    CONSTRAINT [PK_ExternalInfoTypes] PRIMARY KEY CLUSTERED ([ExternalInfoType])
);
