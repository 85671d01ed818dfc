-- 5.00062 only: AdvertLines (5.00061) kept a unique index, but one media item may have several lines per station.
-- The unique index (other than the primary key) is dropped and the clustered, non-unique IX_AdvertLines made,
-- as dbo.AdvertLines.Table.sql has it; a table that already has a clustered index is left alone.
IF NOT EXISTS (SELECT * FROM sys.indexes WHERE [object_id] = OBJECT_ID(N'[dbo].[AdvertLines]') AND [type] = 1)
BEGIN
    DECLARE @UniqueIndex sysname = (SELECT TOP 1 [name] FROM sys.indexes
        WHERE [object_id] = OBJECT_ID(N'[dbo].[AdvertLines]') AND [type] = 2 AND [is_unique] = 1 AND [is_primary_key] = 0);
    IF @UniqueIndex IS NOT NULL
    BEGIN
        DECLARE @DropIndex nvarchar(max) = N'DROP INDEX ' + QUOTENAME(@UniqueIndex) + N' ON [dbo].[AdvertLines]';
        EXEC sp_executesql @DropIndex;
    END
    CREATE CLUSTERED INDEX [IX_AdvertLines] ON [dbo].[AdvertLines] ([MediaId], [StationId]);
END
