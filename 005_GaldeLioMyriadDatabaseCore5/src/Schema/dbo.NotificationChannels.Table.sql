-- Notification channels (email, Pushover, Twitter ...): ChannelReference comes from the identity.
-- Not pinned by the code: Description nvarchar(255), Settings nvarchar(max) (JSON).
IF OBJECT_ID(N'[dbo].[NotificationChannels]', N'U') IS NULL
CREATE TABLE [dbo].[NotificationChannels] (
    [ChannelReference] int IDENTITY(1,1) NOT NULL,
    [ChannelType] int NULL,
    [Description] nvarchar(255) NULL,
    [IsEnabled] bit NULL,
    [Settings] nvarchar(max) NULL,
    CONSTRAINT [PK_NotificationChannels] PRIMARY KEY CLUSTERED ([ChannelReference])
);
