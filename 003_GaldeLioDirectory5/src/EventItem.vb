''' <summary>
''' One entry of the Directory event log (the Events table): what happened (application area and
''' event id), how it ended, who did it and on which computer.
''' </summary>
Public Class EventItem

    ''' <summary>
    ''' How an event ended. Only Failed (0) and Success (1) are stored; the other names are the
    ''' same two values under the names callers use.
    ''' </summary>
    Public Enum DirectoryEventStatusEnum
        Failed = 0
        Success = 1
        Failure = Failed
        Fail = Failed
        [Error] = Failed
        ErrorCode = Failed
        FailureOrError = Failed
        None = Failed
        Unknown = Failed
        Successful = Success
        OK = Success
        Safe = Success
        Completed = Success
        Information = Success
    End Enum

    ' The enums below name (application area, event) pairs of the Directory area.

    Public Enum DirectoryApplicationAreaEnum
        Contact = DirectoryDatabase.DIRECTORY_APPAREA_ID
    End Enum

    Public Enum DirectoryEventEnum
        DeleteContact = DirectoryDatabaseEventsEnum.ContactDeleted
    End Enum

    Public Enum EventCodes
        ContactUpdated = DirectoryDatabase.DIRECTORY_APPAREA_ID
    End Enum

    Public Enum EventActionCodes
        Created = DirectoryDatabaseEventsEnum.ContactCreated
        Modified = DirectoryDatabaseEventsEnum.ContactModified
    End Enum

    Public Enum DirectoryEventTypeEnum
        Modify = DirectoryDatabaseEventsEnum.PasswordChanged
    End Enum

    Public Sub New()
        WindowsLogin = Environment.UserName
        LocationName = Environment.MachineName
    End Sub

    Public Sub New(applicationAreaId As Integer, eventId As Integer)
        Me.New()
        Me.ApplicationAreaId = applicationAreaId
        Me.EventId = eventId
    End Sub

    Public Sub New(applicationAreaId As Integer, eventId As Integer, notes As String, status As DirectoryEventStatusEnum)
        Me.New(applicationAreaId, eventId)
        Me.Notes = notes
        Me.Status = status
    End Sub

    Public Sub New(applicationAreaId As Integer, eventId As Integer, stationName As String, notes As String, status As DirectoryEventStatusEnum)
        Me.New(applicationAreaId, eventId, notes, status)
        Me.StationName = stationName
    End Sub

    Public Sub New(applicationAreaId As Integer, eventId As Integer, stationName As String, dateTime1Utc As Date, dateTime2Utc As Date, notes As String, status As DirectoryEventStatusEnum)
        Me.New(applicationAreaId, eventId, stationName, notes, status)
        Me.DateTime1Utc = dateTime1Utc
        Me.DateTime2Utc = dateTime2Utc
    End Sub

    ''' <summary>Identity of the row in the Events table; 0 until written.</summary>
    Public Property Reference As Integer
    Public Property ApplicationAreaId As Integer
    Public Property EventId As Integer
    Public Property Notes As String = ""
    Public Property Status As DirectoryEventStatusEnum
    Public Property ContactReference As Integer
    ''' <summary>The computer the event happened on.</summary>
    Public Property LocationName As String
    Public Property StationName As String
    Public Property DateTime1Utc As Date
    Public Property DateTime2Utc As Date
    Public Property WindowsLogin As String
    Public Property IsSystemEvent As Boolean
    Public Property EventDateUtc As Date

    Public Overrides Function ToString() As String
        Return $"Area {ApplicationAreaId}, Event {EventId}, {Status}: {Notes}"
    End Function

End Class
