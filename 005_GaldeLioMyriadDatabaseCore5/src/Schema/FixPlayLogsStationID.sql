-- Databases after 5 and before 5.00014: play-log rows without a station get the station of the log item they were played from.
-- Runs on [dbo].[Log] (station 0), then OpenDatabaseAsync replays it on each station's existing Log<n> with "Log]" renamed,
-- so the station id is read from the table name: [Log] gives 0, [Log12] gives 12. Rows already given a station are kept.
DECLARE @LogTable nvarchar(128) = N'[Log]';
DECLARE @StationId int = CAST(SUBSTRING(@LogTable, 5, LEN(@LogTable) - 5) AS int);
UPDATE [PlayLogs] SET [StationID] = @StationId
    FROM [PlayLogs] INNER JOIN [dbo].[Log] AS [LogItem]
        ON [PlayLogs].[LogReference] = [LogItem].[Reference] AND [PlayLogs].[MediaId] = [LogItem].[MediaId]
    WHERE [PlayLogs].[StationID] IS NULL;
