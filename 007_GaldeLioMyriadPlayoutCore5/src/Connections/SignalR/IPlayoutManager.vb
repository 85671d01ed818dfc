' Declares what a playout connection offers on top of IMediaEngineManager, grouped into regions
' for stations, users, media, pads, favourites, QAE, log, on-air, SmartInfo, splits and the split
' player. Every operation reports through a result wrapper such as ObjectResult, BooleanResult,
' IntegerResult or a ResultBase subclass. Some return that wrapper directly and others return it
' as a Task that callers must await. Nested classes carry settings and multi-field results, and
' ClientApplicationTypeEnum tags the caller when authenticating. Several features come as paired
' start/stop, register/unregister or request/release calls.
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Connections
Imports GaldeLio.MyriadMediaEngineCore5.Connections.SignalR

Namespace Connections.SignalR

    Public Interface IPlayoutManager
        Inherits IMediaEngineManager

        ''' <summary>
        ''' Data shape wrapped by GetSettings; it has no logic, so each property keeps its type's
        ''' default until assigned.
        ''' </summary>
        Class Settings
            Public Property ProfileName As String
            Public Property Guid As Guid
            Public Property MediaEnginePlayersType As MediaEngine.PlayerTypeEnum
            Public Property MultiStationMode As Boolean
            Public Property MediaEngineInstanceGuid As Guid
        End Class

#Region "General"

        Function GetSettings() As ObjectResult(Of Settings)
        Function DatabaseGetDescription() As ObjectResult(Of DatabaseDescription)
        Function DatabaseGetSettings() As ObjectResult(Of DatabaseSettings)

        Function StationGetOpenStations() As Task(Of ObjectResult(Of List(Of StationInfo)))

        ''' <summary>
        ''' Values are explicit, sparse and grouped by hundreds, and declaration order does not
        ''' follow numeric order, since Websocket (100) is declared last. PlayoutRemote is zero, so
        ''' an unassigned value reads as PlayoutRemote.
        ''' </summary>
        Enum ClientApplicationTypeEnum
            PlayoutRemote = 0
            PlayoutRemoteViaRes = 102
            PlayoutQAESmartTransfer = 101
            Anywhere = 201
            AnywhereViaRes = 302
            BroadcastDotRadio = 401
            SplitSlave = 501
            ' The names the playout's code (007) gives these values, and the values only it uses.
            Websocket = 100
        End Enum

        ''' <summary>
        ''' None of the three constructors sets the two nullable dates, so they stay Nothing until
        ''' the implementer assigns them.
        ''' </summary>
        Class CurrentTimeResult
            Inherits ResultBase

            Public Property CurrentTimeUtc As Nullable(Of Date)
            Public Property CurrentTimeLocal As Nullable(Of Date)

            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Unlike the split result classes, this lets the base parameterless constructor run
            ''' implicitly and then assigns FailMessage, instead of handing the message to a base
            ''' constructor.
            ''' </summary>
            Public Sub New(ByVal failMessage As String)
                MyBase.FailMessage = failMessage
            End Sub

            Public Sub New(ByVal ex As Exception)
                MyBase.new(ex)
            End Sub
        End Class

        Function GetCurrentTime() As Task(Of CurrentTimeResult)

        ''' <summary>
        ''' Synchronous selection by numeric id; ChangeStation takes the same id but returns a Task.
        ''' </summary>
        Function StationSelect(ByVal stationId As Integer) As BooleanResult
        Function StationSelectBySplitExternalReference(ByVal externalReference As String) As BooleanResult
        Function StationGetSelectedInformation() As ObjectResult(Of StationInfo)
        Function StationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of Stations.StationEnablerCodeInfo))
        Function StationGetSelectedSettings() As ObjectResult(Of StationSettings)

        Function ChangeStation(ByVal stationId As Integer) As Task(Of BooleanResult)

#End Region

#Region "User/Authentication"

        ''' <summary>
        ''' Takes no application type; AuthenticateWithApplicationType adds a
        ''' ClientApplicationTypeEnum value to the same two credentials.
        ''' </summary>
        Function Authenticate(ByVal username As String, ByVal passwordMd5 As String) As BooleanResult
        Function AuthenticateWithApplicationType(ByVal username As String, ByVal passwordMd5 As String, ByVal appType As ClientApplicationTypeEnum) As BooleanResult
        Function GetCurrentUser() As ObjectResult(Of MyriadUser)

#End Region

#Region "Media"

        ''' <summary>
        ''' Image content comes back as a raw byte array inside the result, with the image kind
        ''' chosen by MediaImage.ImageTypeEnum.
        ''' </summary>
        Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte())

#End Region

#Region "Pad"

        ''' <summary>
        ''' Play and cue share one signature, and both report an integer result for the given media
        ''' id and QuickPlayParams.
        ''' </summary>
        Function QuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)
        Function QuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)

#End Region

#Region "Favourites"

        Function FavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet))
        ''' <summary>
        ''' Listing and reading are both scoped by the same FavouritesTypeEnum, and a single set is
        ''' then picked by its title.
        ''' </summary>
        Function FavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList))
        Function FavouritesReadSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet))

        ''' <summary>
        ''' Both the slot index and the media id are passed, and the play mode is chosen per call.
        ''' </summary>
        Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)

        ''' <summary>
        ''' Split groups are addressed by group id only and report a BooleanResult instead of an
        ''' integer.
        ''' </summary>
        Function FavouritesPlaySplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
        Function FavouritesCueSplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)

        ''' <summary>
        ''' Writes one media id into a slot of the set named by type and title, the same pair
        ''' FavouritesReadSet uses.
        ''' </summary>
        Function FavouritesSetItem(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult)

#End Region

#Region "Qae"

        ''' <summary>
        ''' A synchronous start/stop pair, unlike the Task-returning split player pair.
        ''' </summary>
        Function QaeStartEvents() As BooleanResult
        Function QaeStopEvents() As BooleanResult

        Function QaeGetState() As Task(Of ObjectResult(Of QaeState))

        Function QaeGo() As Task(Of BooleanResult)

        ''' <summary>
        ''' Mode can be changed with a bare QaeModeEnum or with an IQae.ChangeModeParams object.
        ''' </summary>
        Function QaeChangeMode(mode As DbCoreShared.QaeModeEnum) As Task(Of BooleanResult)
        Function QaeChangeModeParams(params As IQae.ChangeModeParams) As Task(Of BooleanResult)

        Function QaeRequestCueItem(itemIndex As Integer) As Task(Of BooleanResult)
        ''' <summary>
        ''' Playing requires a QaeGoReasonEnum reason, while cueing takes only the item index.
        ''' </summary>
        Function QaeRequestPlayItem(itemIndex As Integer, reason As QnxtAudioEngine.QaeGoReasonEnum) As Task(Of BooleanResult)

        ''' <summary>
        ''' Both item actions address the item by index; dumping also takes a QaeBase.DumpTypeEnum.
        ''' </summary>
        Function QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult)
        Function QaeToggleItemChainType(ByVal itemIndex As Integer) As Task(Of BooleanResult)

        Function QaeGetCurrentItems() As ObjectResult(Of QaeItems)

        ''' <summary>
        ''' Start takes the destination location id; cancel and complete take no arguments and so
        ''' name no transfer.
        ''' </summary>
        Function QaeStartSmartTransfer(destinationLocationId As Integer) As Task(Of BooleanResult)
        Function QaeCancelSmartTransfer() As Task(Of BooleanResult)
        Function QaeCompleteSmartTransfer() As Task(Of BooleanResult)

#End Region

#Region "Log"

        ''' <summary>
        ''' Reads between two LogItemSequence bounds; the hours variant takes integer sequence bases
        ''' and a flag to populate missing sequences.
        ''' </summary>
        Function LogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadItemsResult))
        Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems))

        Function LogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
        ''' <summary>
        ''' Items are addressed by integer reference, the same value LogRestoreLogItem takes;
        ''' softDelete and deleteVoiceLink are passed per call.
        ''' </summary>
        Function LogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult)
        Function LogRestoreLogItem(reference As Integer) As Task(Of BooleanResult)

#End Region

#Region "On Air"

        Function OnAirControlGetStatus() As Task(Of ObjectResult(Of OnAirControl.StatusEnum))
        Function OnAirControlRequest() As Task(Of BooleanResult)
        Function OnAirControlRelease() As Task(Of BooleanResult)

#End Region

#Region "Smart Info"

        ''' <summary>
        ''' The three SmartInfo reads are synchronous, and each returns one item or report.
        ''' </summary>
        Function SmartInfoGetCurrentItem() As ObjectResult(Of SmartInfo.SmartInfoItem)
        Function SmartInfoGetCurrentWeather() As ObjectResult(Of SmartInfo.Weather.WeatherReport)
        Function SmartInfoGetCurrentTraffic() As ObjectResult(Of SmartInfo.Traffic.TrafficReport)

#End Region

#Region "Splits"

        ''' <summary>
        ''' Carries split group ranges and groups in one result; the failure-message constructor
        ''' passes the message with Nothing as the second base argument.
        ''' </summary>
        Class ReadSplitGroupInformationResult
            Inherits ResultBase

            Public Property GroupRanges As List(Of MyriadCore5.Splits.SplitGroupRange)
            Public Property Groups As List(Of MyriadCore5.Splits.SplitGroup)

            Public Sub New()
                MyBase.new()
            End Sub

            Public Sub New(ByVal ex As Exception)
                MyBase.new(ex)
            End Sub

            Public Sub New(ByVal failMessage As String)
                MyBase.New(failMessage, Nothing)
            End Sub
        End Class


        ''' <summary>
        ''' Same constructor pattern as the group result, carrying only a list of split breaks.
        ''' </summary>
        Class ReadSplitBreakLengthsResult
            Inherits ResultBase

            Public Property Breaks As List(Of MyriadCore5.Splits.SplitBreak)

            Public Sub New()
                MyBase.new()
            End Sub

            Public Sub New(ByVal ex As Exception)
                MyBase.new(ex)
            End Sub

            Public Sub New(ByVal failMessage As String)
                MyBase.New(failMessage, Nothing)
            End Sub
        End Class

        Function SplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus))

        ''' <summary>
        ''' Controller and slave registration take the same SplitsRegisterInformation type, and each
        ''' has an unregister counterpart with no arguments.
        ''' </summary>
        Function SplitsRegisterAsController(ByVal info As MyriadPlayoutCore5.Connections.MyriadNetwork.ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult)
        Function SplitsUnRegisterAsController() As Task(Of BooleanResult)

        Function SplitsRegisterAsSlave(ByVal info As MyriadPlayoutCore5.Connections.MyriadNetwork.ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult)
        Function SplitsUnRegisterAsSlave() As Task(Of BooleanResult)

        Function SplitsPerformSplitGroupAction(ByVal e As MyriadPlayoutCore5.Splits.SplitGroupActionEventArgs) As Task(Of BooleanResult)
        Function SplitsPerformSplitBreakAction(ByVal e As MyriadPlayoutCore5.Splits.SplitBreakActionEventArgs) As Task(Of BooleanResult)
        Function SplitsSetSplitStatus(ByVal e As SplitStatus) As Task(Of BooleanResult)

        Function SplitsSplitGroupNotification(ByVal e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitGroupNotificationEventArgs) As Task(Of BooleanResult)
        Function SplitsSplitBreakNotification(ByVal e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitBreakNotificationEventArgs) As Task(Of BooleanResult)

        Function ReadSplitGroupInformation() As Task(Of ReadSplitGroupInformationResult)
        ''' <summary>
        ''' Takes a list of break dates and returns the matching breaks inside a
        ''' ReadSplitBreakLengthsResult.
        ''' </summary>
        Function ReadSplitBreakLengths(breakDates As List(Of Date)) As Task(Of ReadSplitBreakLengthsResult)

#End Region

#Region "Split Player"

        Function SplitPlayerStartEvents() As Task(Of BooleanResult)
        Function SplitPlayerStopEvents() As Task(Of BooleanResult)

        Function ReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreaks.AdvertBreak)))

        ''' <summary>
        ''' The awaitCompletion flag is passed alongside the list of current and next log items.
        ''' </summary>
        Function SetCurrentAndNextLogItems(currentItems As List(Of LogItem), awaitCompletion As Boolean) As Task(Of BooleanResult)
        Function SetCurrentShowInformation(info As NowPlaying.ShowInformation) As Task(Of BooleanResult)

#End Region

    End Interface

End Namespace
