-- Media items that were deleted, and when: written insert-or-update on MediaId.
IF OBJECT_ID(N'[dbo].[DeletedMedia]', N'U') IS NULL
CREATE TABLE [dbo].[DeletedMedia] (
    [MediaId] int NOT NULL,
    [DeleteDateUtc] datetime NULL,
    CONSTRAINT [PK_DeletedMedia] PRIMARY KEY CLUSTERED ([MediaId])
);
