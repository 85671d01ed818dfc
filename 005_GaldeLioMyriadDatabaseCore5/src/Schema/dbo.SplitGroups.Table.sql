-- Split groups per station: written insert-or-update on StationId and GroupId; lengths in seconds (MediaId and IsSweeper are the 5.00064/65 columns).
-- Not pinned by the code: GroupTitle nvarchar(255).
IF OBJECT_ID(N'[dbo].[SplitGroups]', N'U') IS NULL
CREATE TABLE [dbo].[SplitGroups] (
    [StationId] int NOT NULL,
    [GroupId] int NOT NULL,
    [GroupTitle] nvarchar(255) NULL,
    [IsSweeper] bit NULL,
    [MediaId] int NULL,
    [PriorityLength] real NULL,
    [ShortestLength] real NULL,
    [LongestLength] real NULL,
    CONSTRAINT [PK_SplitGroups] PRIMARY KEY CLUSTERED ([StationId], [GroupId])
);
