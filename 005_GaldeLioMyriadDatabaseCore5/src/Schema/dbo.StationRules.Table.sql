-- Station rule sets: RulesReference comes from the identity (0 means "no rules" in Clocks.StationRulesReference).
-- Not pinned by the code: RulesName nvarchar(255); Settings nvarchar(max) holds the StationRules settings as JSON, as Clocks.Settings does for a clock.
IF OBJECT_ID(N'[dbo].[StationRules]', N'U') IS NULL
CREATE TABLE [dbo].[StationRules] (
    [RulesReference] int IDENTITY(1,1) NOT NULL,
    [StationId] int NULL,
    [RulesName] nvarchar(255) NULL,
    [IsDefault] bit NULL,
    [Settings] nvarchar(max) NULL,
    CONSTRAINT [PK_StationRules] PRIMARY KEY CLUSTERED ([RulesReference])
);
