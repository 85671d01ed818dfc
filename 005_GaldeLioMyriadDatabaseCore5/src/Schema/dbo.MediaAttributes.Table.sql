-- Per-station attributes of a media item (AttributeLevel is the 5.00061 column): rewritten per item and station.
IF OBJECT_ID(N'[dbo].[MediaAttributes]', N'U') IS NULL
CREATE TABLE [dbo].[MediaAttributes] (
    [MediaId] int NULL,
    [StationId] int NULL,
    [AttributeType] int NULL,
    [AttributeIndex] int NULL,
    [AttributeNumber] int NULL,
    [AttributeLevel] int NULL
);
