' Defines the inclusive ranges of notification type values for each notification class.
' Subscription.GetNotificationClassForType repeats these ranges as literals, so change both
' together.
Namespace Notifications
Friend Class Constants
    Friend Const MACHINELOCAL_NOTIFICATIONTYPE_BASE = 10000
    Friend Const MACHINELOCAL_NOTIFICATIONTYPE_END = 19999
    Friend Const DATABASE_NOTIFICATIONTYPE_BASE = 50000
    Friend Const DATABASE_NOTIFICATIONTYPE_END = 99999
    Friend Const STATION_NOTIFICATIONTYPE_BASE = 100000
    Friend Const STATION_NOTIFICATIONTYPE_END = 199999
    Friend Const AUTOIMPORTER_NOTIFICATIONTYPE_BASE = 200000
    Friend Const AUTOIMPORTER_NOTIFICATIONTYPE_END = 200999
End Class
End Namespace
