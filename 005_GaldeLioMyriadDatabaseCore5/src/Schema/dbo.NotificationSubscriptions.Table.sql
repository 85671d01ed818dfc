-- Subscriptions of recipients to notifications through a channel: SubscriptionReference comes from the identity.
-- Not pinned by the code: NotificationReference nvarchar(255), Recipients and Settings nvarchar(max) (JSON).
IF OBJECT_ID(N'[dbo].[NotificationSubscriptions]', N'U') IS NULL
CREATE TABLE [dbo].[NotificationSubscriptions] (
    [SubscriptionReference] int IDENTITY(1,1) NOT NULL,
    [ChannelReference] int NULL,
    [NotificationClass] int NULL,
    [NotificationType] int NULL,
    [NotificationReference] nvarchar(255) NULL,
    [IsEnabled] bit NULL,
    [Recipients] nvarchar(max) NULL,
    [Settings] nvarchar(max) NULL,
    CONSTRAINT [PK_NotificationSubscriptions] PRIMARY KEY CLUSTERED ([SubscriptionReference])
);
