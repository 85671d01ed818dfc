Imports System.ComponentModel

''' <summary>How OpenDatabaseAsync treats a Directory Database that does not exist yet.</summary>
Public Enum AutoCreateEnum
    DoNotCreate = 0
    Prompt = 1
    Always = 2
    ''' <summary>Another name for Always.</summary>
    AutoCreate = Always
End Enum

''' <summary>Result of DirectoryDatabase.LoadProfile.</summary>
Public Enum LoadSettingsResultEnum
    Success = 0
    NoSettingsFound = 1
    LocationError = 2
End Enum

''' <summary>Result of DirectoryDatabase.VerifyUserOTPCodeAsync.</summary>
Public Enum VerifyUserOTPCodeResult
    NoOTPKey = 0
    Success = 1
    Fail = 2
End Enum

''' <summary>
''' The events of the Directory application area (201), registered with the Directory Database;
''' the values are the EventId written to the Events table.
''' </summary>
Public Enum DirectoryDatabaseEventsEnum
    <Description("Directory opened")> ApplicationOpened = 1
    <Description("Directory closed")> ApplicationClosed = 2
    <Description("Login")> ContactLogin = 3
    <Description("Logout")> ContactLogout = 4
    <Description("Contact created")> ContactCreated = 5
    <Description("Contact modified")> ContactModified = 6
    <Description("Contact deleted")> ContactDeleted = 7
    <Description("Password or One-Time PIN changed")> PasswordChanged = 8
    <Description("Login failed")> LoginFailed = 9
End Enum

' The enums below name the (application area, event) pairs some callers build an EventItem
' from: the first value of each pair is the Directory application area, the second the event.

Public Enum DirectoryEventTypeEnum
    CONTACT = DirectoryDatabase.DIRECTORY_APPAREA_ID
End Enum

Public Enum DirectoryEventSubTypeEnum
    CONTACT_LOGIN = DirectoryDatabaseEventsEnum.ContactLogin
End Enum

Public Enum DirectoryObjectTypesEnum
    LoginChangePassword = DirectoryDatabase.DIRECTORY_APPAREA_ID
End Enum

''' <summary>Application areas of the permissions every user may write for themselves.</summary>
Public Enum ModuleEnum
    DIRECTORY = DirectoryDatabase.DIRECTORY_APPAREA_ID
    EVENTS = 202
End Enum

''' <summary>Personal Directory permissions (area 201), beside DirectoryPermissions.PermissionIdsEnum.</summary>
Public Enum DirectoryPermissionEnum
    DIRECTORY_FNKEY = 5
    DIRECTORY_SPEEDDIALS = 6
    DIRECTORY_SHORTCODE = 7
End Enum

''' <summary>Personal Events permissions (area 202).</summary>
Public Enum EventsPermissionEnum
    EVENTS_RECEPT_INCOMING_CALL = 1
    EVENTS_RECEPT_OUTGOING_CALL = 2
End Enum

''' <summary>Application areas of the Myriad Playout permissions kept with a contact.</summary>
Public Enum GeneralPermissionsEnum
    ''' <summary>Holds RestrictStationAccess (201) and AllowedStationHours (202).</summary>
    AllowedHoursSecurity = 2004
End Enum
