-- 5.00044: index for the scheduler's separation searches (a media item's nearest plays by EstimatedStartDateUtc).
-- Runs on [dbo].[Log], then OpenDatabaseAsync replays it on each station's existing Log<n> ("Log]" and "_Log_" renamed).
IF NOT EXISTS (SELECT * FROM sys.indexes WHERE [object_id] = OBJECT_ID(N'[dbo].[Log]') AND [name] = N'IX_Log_MediaStartDate')
    CREATE NONCLUSTERED INDEX [IX_Log_MediaStartDate] ON [dbo].[Log] ([MediaId], [EstimatedStartDateUtc]);
