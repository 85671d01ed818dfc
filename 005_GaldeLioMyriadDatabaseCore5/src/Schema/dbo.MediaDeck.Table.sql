-- Scheduling decks: the order (Position) of each category's items per station, with the scheduler's test counts.
IF OBJECT_ID(N'[dbo].[MediaDeck]', N'U') IS NULL
CREATE TABLE [dbo].[MediaDeck] (
    [MediaId] int NULL,
    [StationId] int NULL,
    [ItemType] int NULL,
    [CategoryIndex] int NULL,
    [CategoryNumber] int NULL,
    [Position] int NULL,
    [CurTimesTested] int NULL,
    [AvgTimesTestedBeforeSchedule] int NULL,
    [NumTimesInAverage] int NULL
);
