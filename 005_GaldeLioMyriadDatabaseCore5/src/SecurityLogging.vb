Imports System.ComponentModel

''' <summary>
''' The application areas and events that Myriad records in the Directory's history. The areas
''' and their events are registered with the Directory at start-up (CheckDirectoryAppSecurityAreas);
''' the numbers are stored, so they must not change.
''' </summary>
Public Class SecurityLogging

    Public Enum AppAreaIdsEnum
        <Description("Myriad Media")> Media = 2002
        <Description("Myriad Scheduled Log")> ScheduledLog = 2004
        <Description("Myriad Media Wall")> MediaWall = 2006
    End Enum

    Public Enum MediaEventIdsEnum
        <Description("Media items updated")> UpdateItems = 1
    End Enum

    Public Enum ScheduledLogEventIdsEnum
        <Description("Log hours added")> LogAdded = 30
        <Description("Log hours removed")> LogRemoved = 31
        <Description("Log item deleted")> LogItemDeleted = 32
        <Description("Advert log merged")> LogAdvertsMerged = 33
        <Description("Adverts removed from the log")> LogAdvertsRemoved = 34
        <Description("Hour mode changed")> ModeChanged = 35
        <Description("Break items removed from the log")> LogBreakItemsRemoved = 36
    End Enum

    Public Enum MediaWallEventIdsEnum
        <Description("Media item written")> Written = 1
        <Description("Media item deleted")> Deleted = 2
        <Description("Media item copied")> Copied = 3
        <Description("Media item moved")> Moved = 4
        <Description("Media file imported")> ImportedMediaFile = 5
        <Description("Media list imported")> ImportedMediaList = 6
        <Description("Transport file imported")> ImportedTransportFile = 7
        <Description("Media file exported")> ExportedMediaFile = 8
        <Description("Transport file exported")> ExportedTransportFile = 9
    End Enum

    ''' <summary>An application area and the enum of the events recorded under it.</summary>
    Public Class ApplicationAreaInfo
        Public Sub New(appAreaId As AppAreaIdsEnum, eventsEnum As Type)
            Me.AppAreaId = appAreaId
            Me.EventsEnum = eventsEnum
        End Sub

        Public ReadOnly Property AppAreaId As AppAreaIdsEnum
        Public ReadOnly Property EventsEnum As Type
    End Class

    Public Shared Function GetAllApplicationAreas() As List(Of ApplicationAreaInfo)
        Return New List(Of ApplicationAreaInfo) From {
            New ApplicationAreaInfo(AppAreaIdsEnum.Media, GetType(MediaEventIdsEnum)),
            New ApplicationAreaInfo(AppAreaIdsEnum.ScheduledLog, GetType(ScheduledLogEventIdsEnum)),
            New ApplicationAreaInfo(AppAreaIdsEnum.MediaWall, GetType(MediaWallEventIdsEnum))}
    End Function

End Class
