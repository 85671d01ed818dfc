-- Per-station scheduling values of a media item (NumericIntValue1..7 are Monday..Sunday hour bit masks for bookings).
-- Not pinned by the code: StringValue nvarchar(max).
IF OBJECT_ID(N'[dbo].[MediaScheduling]', N'U') IS NULL
CREATE TABLE [dbo].[MediaScheduling] (
    [MediaId] int NULL,
    [StationId] int NULL,
    [SchedulingItemType] int NULL,
    [NumericValue] float NULL,
    [NumericIntValue1] int NULL,
    [NumericIntValue2] int NULL,
    [NumericIntValue3] int NULL,
    [NumericIntValue4] int NULL,
    [NumericIntValue5] int NULL,
    [NumericIntValue6] int NULL,
    [NumericIntValue7] int NULL,
    [StringValue] nvarchar(max) NULL
);
