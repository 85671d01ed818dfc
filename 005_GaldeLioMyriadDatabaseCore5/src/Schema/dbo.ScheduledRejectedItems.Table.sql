-- Items the scheduler tested and rejected for a log item: Reference is the identity key
-- (PassNumber, RuleReason and ReferenceDateUtc are the 5.00046 and 5.00059 columns).
IF OBJECT_ID(N'[dbo].[ScheduledRejectedItems]', N'U') IS NULL
CREATE TABLE [dbo].[ScheduledRejectedItems] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [StationId] int NULL,
    [LogReference] int NULL,
    [LogSequenceBase] int NULL,
    [ReferenceDateUtc] datetime2(7) NULL,
    [RuleNumber] int NULL,
    [RuleReason] int NULL,
    [PassNumber] int NULL,
    [MediaId] int NULL,
    [ItemType] int NULL,
    [RelatedItemId1] int NULL,
    [RelatedItemId2] int NULL,
    [RelatedDateUtc] datetime2 NULL,
    CONSTRAINT [PK_ScheduledRejectedItems] PRIMARY KEY CLUSTERED ([Reference])
);
