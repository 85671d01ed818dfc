-- Media importer groups: Reference comes from the identity (INSERT ... SELECT SCOPE_IDENTITY()).
-- Not pinned by the code: GroupName nvarchar(255), Settings nvarchar(max) (JSON).
IF OBJECT_ID(N'[dbo].[ImporterGroups]', N'U') IS NULL
CREATE TABLE [dbo].[ImporterGroups] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [GroupName] nvarchar(255) NULL,
    [LocationId] int NULL,
    [IsEnabled] bit NULL,
    [Settings] nvarchar(max) NULL,
    [LastCheckedDateUtc] datetime NULL,
    [LastSuccessfulImportDateUtc] datetime NULL,
    [LastSuccessfulImportMediaId] int NULL,
    [LastModifiedDateUtc] datetime NULL,
    CONSTRAINT [PK_ImporterGroups] PRIMARY KEY CLUSTERED ([Reference])
);
