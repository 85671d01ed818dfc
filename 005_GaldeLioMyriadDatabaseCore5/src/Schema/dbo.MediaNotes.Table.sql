-- Notes on media items, with optional date and time-of-day ranges (times in seconds): Reference is the identity key.
-- Not pinned by the code: Notes nvarchar(max).
IF OBJECT_ID(N'[dbo].[MediaNotes]', N'U') IS NULL
CREATE TABLE [dbo].[MediaNotes] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [MediaId] int NULL,
    [NoteType] int NULL,
    [StartDateTimeUtc] datetime NULL,
    [EndDateTimeUtc] datetime NULL,
    [StartTime] float NULL,
    [EndTime] float NULL,
    [Notes] nvarchar(max) NULL,
    CONSTRAINT [PK_MediaNotes] PRIMARY KEY CLUSTERED ([Reference])
);
