-- The clock assigned to each hour of a clock assignment set: rewritten as a whole per set.
IF OBJECT_ID(N'[dbo].[ClockAssignmentSetItems]', N'U') IS NULL
CREATE TABLE [dbo].[ClockAssignmentSetItems] (
    [SetReference] int NULL,
    [HourDateTimeUtc] datetime NULL,
    [ClockReference] int NULL
);
