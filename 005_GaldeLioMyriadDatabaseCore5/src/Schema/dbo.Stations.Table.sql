-- Stations: StationId is given by the code (station 0 is added by CheckStationsTableAsync); the defaults carry the names the 5.00016 upgrade gives them.
-- Not pinned by the code: StationName nvarchar(255), OnAirControllerLocationId/LockLevel int, OnAirControllerLastUpdatedUtc datetime.
IF OBJECT_ID(N'[dbo].[Stations]', N'U') IS NULL
CREATE TABLE [dbo].[Stations] (
    [StationId] int NOT NULL,
    [StationName] nvarchar(255) NULL,
    [ParentStationId] int NULL,
    [UseParentStationSettings] bit NULL,
    [StationType] int NOT NULL CONSTRAINT [DF_Stations_StationType] DEFAULT 0,
    [IsEnabled] bit NOT NULL CONSTRAINT [DF_Stations_IsEnabled] DEFAULT 1,
    [IsTrainingStation] bit NOT NULL CONSTRAINT [DF_Stations_IsTrainingStation] DEFAULT 0,
    [StationReference] nvarchar(255) NULL,
    [OCPSettings] nvarchar(max) NULL,
    [OnAirControllerLocationId] int NULL,
    [OnAirControllerLockLevel] int NULL,
    [OnAirControllerLastUpdatedUtc] datetime NULL,
    CONSTRAINT [PK_Stations] PRIMARY KEY CLUSTERED ([StationId])
);
