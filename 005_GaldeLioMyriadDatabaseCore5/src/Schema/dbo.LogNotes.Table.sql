-- Notes on a station's log items: [dbo].[LogNotes] is station 0's; OpenDatabaseAsync makes each playout station's
-- LogNotes<n> from this script by replacing "LogNotes]" with "LogNotes<n>]" and "_LogNotes_" with "_LogNotes<n>_".
-- Reference is the identity key. Not pinned by the code: Notes nvarchar(max).
IF OBJECT_ID(N'[dbo].[LogNotes]', N'U') IS NULL
CREATE TABLE [dbo].[LogNotes] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [LogReference] int NULL,
    [NoteType] int NULL,
    [Notes] nvarchar(max) NULL,
    CONSTRAINT [PK_LogNotes_Reference] PRIMARY KEY CLUSTERED ([Reference])
);
