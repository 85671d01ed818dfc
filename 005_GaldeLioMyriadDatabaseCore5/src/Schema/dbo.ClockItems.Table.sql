-- The lines of an advanced clock in LineNumber order: rewritten as a whole per clock.
-- Not pinned by the code: ItemReference and InformationString1..6 nvarchar(255), Settings nvarchar(max) (JSON).
IF OBJECT_ID(N'[dbo].[ClockItems]', N'U') IS NULL
CREATE TABLE [dbo].[ClockItems] (
    [ClockReference] int NULL,
    [LineNumber] int NULL,
    [Type] int NULL,
    [MediaID] int NULL,
    [ItemReference] nvarchar(255) NULL,
    [ReferenceDateUtc] datetime2 NULL,
    [ReferenceLength] float NULL,
    [Information1] float NULL,
    [Information2] float NULL,
    [Information3] float NULL,
    [Information4] float NULL,
    [Information5] float NULL,
    [Information6] float NULL,
    [InformationString1] nvarchar(255) NULL,
    [InformationString2] nvarchar(255) NULL,
    [InformationString3] nvarchar(255) NULL,
    [InformationString4] nvarchar(255) NULL,
    [InformationString5] nvarchar(255) NULL,
    [InformationString6] nvarchar(255) NULL,
    [Settings] nvarchar(max) NULL,
    [ChainType] int NULL
);
