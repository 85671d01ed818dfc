-- Schedule clocks: ClockReference comes from the identity (StationRulesReference is the 5.00058 column, 0 = none).
-- Not pinned by the code: ClockName nvarchar(255), BackColor/TextColor nvarchar(50) (a colour's text), Settings nvarchar(max) (JSON).
IF OBJECT_ID(N'[dbo].[Clocks]', N'U') IS NULL
CREATE TABLE [dbo].[Clocks] (
    [ClockReference] int IDENTITY(1,1) NOT NULL,
    [StationId] int NULL,
    [ClockName] nvarchar(255) NULL,
    [Mode] int NULL,
    [Type] int NULL,
    [StationRulesReference] int NULL,
    [BackColor] nvarchar(50) NULL,
    [TextColor] nvarchar(50) NULL,
    [Settings] nvarchar(max) NULL,
    CONSTRAINT [PK_Clocks] PRIMARY KEY CLUSTERED ([ClockReference])
);
