-- 5.00047: indexes on the other ids the scheduler's separation searches look up in the log (title and album),
-- each with EstimatedStartDateUtc as AddLogMediaStartDateIndex.sql has for MediaId.
-- Runs on [dbo].[Log], then OpenDatabaseAsync replays it on each station's existing Log<n> ("Log]" and "_Log_" renamed).
IF NOT EXISTS (SELECT * FROM sys.indexes WHERE [object_id] = OBJECT_ID(N'[dbo].[Log]') AND [name] = N'IX_Log_ItemTitleId')
    CREATE NONCLUSTERED INDEX [IX_Log_ItemTitleId] ON [dbo].[Log] ([ItemTitleId], [EstimatedStartDateUtc]);
IF NOT EXISTS (SELECT * FROM sys.indexes WHERE [object_id] = OBJECT_ID(N'[dbo].[Log]') AND [name] = N'IX_Log_AlbumId')
    CREATE NONCLUSTERED INDEX [IX_Log_AlbumId] ON [dbo].[Log] ([AlbumId], [EstimatedStartDateUtc]);
