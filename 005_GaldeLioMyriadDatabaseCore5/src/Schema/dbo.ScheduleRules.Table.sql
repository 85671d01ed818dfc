-- Scheduling rules of a rule set (station rules, clock rules, legacy defaults) per item type and category, in RuleIndex order.
-- Not pinned by the code: Settings nvarchar(max).
IF OBJECT_ID(N'[dbo].[ScheduleRules]', N'U') IS NULL
CREATE TABLE [dbo].[ScheduleRules] (
    [StationId] int NULL,
    [ItemType] int NULL,
    [SetType] int NULL,
    [SetReference] int NULL,
    [AttributeNumber] int NULL,
    [RuleIndex] int NULL,
    [RuleNumber] int NULL,
    [IsBreakable] bit NULL,
    [Settings] nvarchar(max) NULL
);
