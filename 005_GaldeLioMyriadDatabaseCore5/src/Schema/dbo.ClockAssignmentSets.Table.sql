-- Clock assignment sets per station: SetReference comes from the identity.
-- Not pinned by the code: SetName nvarchar(255).
IF OBJECT_ID(N'[dbo].[ClockAssignmentSets]', N'U') IS NULL
CREATE TABLE [dbo].[ClockAssignmentSets] (
    [SetReference] int IDENTITY(1,1) NOT NULL,
    [SetName] nvarchar(255) NULL,
    [StationId] int NULL,
    [IsDefault] bit NULL,
    CONSTRAINT [PK_ClockAssignmentSets] PRIMARY KEY CLUSTERED ([SetReference])
);
