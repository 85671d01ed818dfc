-- Copyright details of a media item: updated, else inserted, on MediaId; text columns are nvarchar(1024) as the 5.00005 upgrade sets them.
-- Not pinned by the code: StartOffset, TotalDuration and MusicDuration float (seconds).
IF OBJECT_ID(N'[dbo].[MediaCopyright]', N'U') IS NULL
CREATE TABLE [dbo].[MediaCopyright] (
    [MediaId] int NOT NULL,
    [StartOffset] float NULL,
    [CopyrightTitle] nvarchar(1024) NULL,
    [Performer] nvarchar(1024) NULL,
    [RecordingNumber] nvarchar(1024) NULL,
    [RecordLabel] nvarchar(1024) NULL,
    [ISRC] nvarchar(1024) NULL,
    [License] nvarchar(1024) NULL,
    [Composer] nvarchar(1024) NULL,
    [Lyricist] nvarchar(1024) NULL,
    [Publisher] nvarchar(1024) NULL,
    [Promoter] nvarchar(1024) NULL,
    [Address] nvarchar(1024) NULL,
    [PRS] nvarchar(1024) NULL,
    [TotalDuration] float NULL,
    [MusicDuration] float NULL,
    [Custom1] nvarchar(1024) NULL,
    [Custom2] nvarchar(1024) NULL,
    [Custom3] nvarchar(1024) NULL,
    [Custom4] nvarchar(1024) NULL,
    CONSTRAINT [PK_MediaCopyright] PRIMARY KEY CLUSTERED ([MediaId])
);
