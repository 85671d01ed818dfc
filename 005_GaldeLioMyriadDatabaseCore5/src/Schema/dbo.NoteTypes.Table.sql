-- Note types and their descriptions, filled from the NotesTypeEnum by CheckNoteTypesTable.
-- Not pinned by the code: Description nvarchar(255).
IF OBJECT_ID(N'[dbo].[NoteTypes]', N'U') IS NULL
CREATE TABLE [dbo].[NoteTypes] (
    [NoteType] int NOT NULL,
    [Description] nvarchar(255) NULL,
    CONSTRAINT [PK_NoteTypes] PRIMARY KEY CLUSTERED ([NoteType])
);
