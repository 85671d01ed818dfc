-- Legacy Instant Track presets, read once to turn them into clocks (databases older than 5.00023).
-- No SQL in the code names its columns: they follow what the conversion uses of a preset (StationId, PresetName, Settings),
-- with Reference as identity key and Settings nvarchar(max) holding the preset settings as JSON; PresetName nvarchar(255).
IF OBJECT_ID(N'[dbo].[InstantTrackPresets]', N'U') IS NULL
CREATE TABLE [dbo].[InstantTrackPresets] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [StationId] int NULL,
    [PresetName] nvarchar(255) NULL,
    [Settings] nvarchar(max) NULL,
    CONSTRAINT [PK_InstantTrackPresets] PRIMARY KEY CLUSTERED ([Reference])
);
