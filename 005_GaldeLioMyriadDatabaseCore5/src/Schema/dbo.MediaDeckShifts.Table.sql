-- Deck shifts: a value per station, item type, category, shift type, day and hour.
IF OBJECT_ID(N'[dbo].[MediaDeckShifts]', N'U') IS NULL
CREATE TABLE [dbo].[MediaDeckShifts] (
    [StationId] int NULL,
    [ItemType] int NULL,
    [CategoryNumber] int NULL,
    [ShiftType] int NULL,
    [DayNumber] int NULL,
    [HourNumber] int NULL,
    [ShiftValue] int NULL
);
