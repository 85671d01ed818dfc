-- Legacy Instant Track hour assignments, read once to build the default clock assignment set (databases older than 5.00023).
-- No SQL in the code names its columns: they follow what the conversion uses of an assignment (the station, HourDateTimeUtc,
-- PresetName); HourDateTimeUtc datetime and PresetName nvarchar(255) are the plainest fitting types.
IF OBJECT_ID(N'[dbo].[ScheduleAssignments]', N'U') IS NULL
CREATE TABLE [dbo].[ScheduleAssignments] (
    [StationId] int NULL,
    [HourDateTimeUtc] datetime NULL,
    [PresetName] nvarchar(255) NULL
);
