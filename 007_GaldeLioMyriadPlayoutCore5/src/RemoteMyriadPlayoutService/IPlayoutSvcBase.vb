Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo

Namespace RemoteMyriadPlayoutService
<ServiceContract([Namespace]:="http://schemas.galdelio.com/MyriadPlayout/2017/03")>
Public Interface IPlayoutSvcBase

#Region "Settings"

    ''' <summary>
    ''' Gets the Name of the runnning Profile
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Settings/GetProfileName", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the name of the running Profile")>
    Function SettingsGetProfileName() As String

    ''' <summary>
    ''' Gets the name of the current Database, and connection details
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Settings/GetDatabaseSettings", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the settings for the current Database")>
    Function SettingsGetDatabaseSettings() As DatabaseSettings

    ''' <summary>
    ''' Gets the name of the current Station
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Settings/GetStationSettings?", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the settings for the current Station")>
    Function SettingsGetStationSettings() As StationSettings

#End Region

#Region " Application "

    ''' <summary>
    ''' Every member has Order 0, so the members are written in alphabetical order of their Name:
    ''' assemblyVersion, fileVersion, informationVersion. IsRequired makes deserialisation reject a
    ''' message that lacks any of these keys. EmitDefaultValue True writes Nothing as null, so
    ''' output from this type always carries all three keys.
    ''' </summary>
    <DataContract()>
    Class ApplicationVersion
        ''' <summary>
        ''' The Assembly Version of the application
        ''' </summary>
        <DataMember(EmitDefaultValue:=True, Name:="assemblyVersion", Order:=0, IsRequired:=True)>
        Public Property AssemblyVersion As String
        ''' <summary>
        ''' The File Version of the application
        ''' </summary>
        <DataMember(EmitDefaultValue:=True, Name:="fileVersion", Order:=0, IsRequired:=True)>
        Public Property FileVersion As String
        ''' <summary>
        ''' The Information Version of the application
        ''' </summary>
        <DataMember(EmitDefaultValue:=True, Name:="informationVersion", Order:=0, IsRequired:=True)>
        Public Property InformationVersion As String
    End Class

    ''' <summary>
    ''' Gets the Version Information for the Application
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Application/GetVersion", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the version information for the application")>
    Function ApplicationGetVersion() As ApplicationVersion

#End Region

#Region "Station"

    ''' <summary>
    ''' Gets the information for the current Station
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Station/GetInformation", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the Information for the current Station")>
    Function StationGetInformation() As StationInfo

#End Region

#Region "Database"

    ''' <summary>
    ''' Gets the Description for the current Database
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Database/GetInformation", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the Information for the current Database")>
    Function DatabaseGetInformation() As DatabaseDescription

#End Region

#Region "Smart Info"

    ''' <summary>
    ''' Gets the current Smart Information
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="SmartInfo/GetCurrentItemInfo", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the current Smart Information")>
    Function SmartInfoGetCurrentItemInfo() As SmartInfoItem

    ''' <summary>
    ''' Gets the current Smart Information Weather
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="SmartInfo/GetCurrentWeather", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the current Smart Information Weather")>
    Function SmartInfoGetCurrentWeather() As WeatherReport
#End Region

#Region " My Media "

    ''' <summary>
    ''' Reads the specified media item
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Media/ReadItem?mediaId={mediaId}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Reads the media item from the database")>
    Function MediaReadItem(mediaId As Integer) As MediaItem

#End Region

#Region " Favourites "

    ''' <summary>
    ''' Gets the current Favourites Set
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Favourites/GetCurrentSet", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Returns the currently selected FavouriteSet")>
    Function FavouritesGetCurrentSet() As FavouritesSet

    ''' <summary>
    ''' Reads the specified value from the Favourites Sets 
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Favourites/GetSetsList?setsType={setsType}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Returns list of all available Favourites Sets")>
    Function FavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As FavouritesSetList

    ''' <summary>
    ''' Gets the specified set as a raw object
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Favourites/GetSet?setsType={setsType}&title={title}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Returns the requested FavouriteSet")>
    Function FavouritesGetSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As FavouritesSet

    ''' <summary>
    ''' Plays the specified Favourite
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Favourites/PlayItem?favIndex={favIndex}&mediaId={mediaId}&playMode={playMode}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Plays the specified Favourite found either by FavouriteIndex or by mediaId, playMode=StartNew|RestartPlaying|StartStop")>
    Function FavouritesPlayItem(favIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Integer

    ''' <summary>
    ''' Cues a Favourite in a player
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Favourites/CueItem?favIndex={favIndex}&mediaId={mediaId}&playMode={playMode}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Cues the specified Favourite found either by FavouriteIndex or by mediaId, playMode=StartNew|RestartPlaying|StartStop")>
    Function FavouritesCueItem(favIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Integer
#End Region

#Region "MME"

    ''' <summary>
    '''  Start Playing the item
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/PlayMedia?player={player}&mediaId={mediaId}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Plays the Media Id in the specified player. Specify player=0 for first available player. Returns the player number if successful")>
    Function PlayersPlayMedia(player As Integer, mediaId As Integer) As Integer

    ''' <summary>
    '''  Cue the item
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/CueMedia?player={player}&mediaId={mediaId}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Cues the Media Id in the specified player. Specify player=0 for first available player. Returns the player number if successful")>
    Function PlayersCueMedia(player As Integer, mediaId As Integer) As Integer

    ''' <summary>
    '''  Changes the state of the item - Starts
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/Play?player={player}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Plays the specified player.")>
    Function PlayersPlay(player As Integer) As Boolean

    ''' <summary>
    '''  Changes the state of the item - Start/Pause
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/PlayPause?player={player}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Plays/Pauses (toggles) the specified player.")>
    Function PlayersPlayPause(player As Integer) As Boolean

    ''' <summary>
    '''  Recues the player
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/Recue?player={player}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Recues the specified player.")>
    Function PlayersReCue(player As Integer) As Boolean

    ''' <summary>
    '''  Intelligent Pause
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/Pause?player={player}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Pauses the specified player.")>
    Function PlayersPause(player As Integer) As Boolean

    ''' <summary>
    '''  Closes the player
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/Close?player={player}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Closes the specified player.")>
    Function PlayersClose(player As Integer) As Boolean

    ''' <summary>
    ''' gets the current MediaItem Information
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/GetPlayerState?player={player}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the current Player State for the specified player.")>
    Function PlayersGetPlayerState(player As Integer) As MediaPlayerSummaryState

    ''' <summary>
    ''' Gets information for all Players
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Players/GetPlayersState", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the current Player State for the all players.")>
    Function PlayersGetPlayersState() As List(Of MediaPlayerSummaryState)
#End Region

#Region " Hardware "

    ''' <summary>
    ''' Change a Line's new state
    ''' </summary>
    ''' <param name="deviceIndex">The index of the device</param>
    ''' <param name="lineIndex">The reference for the line to be read</param>
    <OperationContract()>
    <WebGet(UriTemplate:="Hardware/WriteLine?device={deviceIndex}&line={lineIndex}&lineState={lineState}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Changes the state of a Hardware Line on a Device Connection in the Hardware Manager. Note: deviceIndex is zero-based, lineIndex is 1-based. Valid values for lineState are Set|Clear|Flash|Pulse")>
    Function HardwareWriteLine(deviceIndex As Integer, lineIndex As Integer, lineState As HardwareLineStateEnum) As Boolean

#End Region

#Region " Qae "

    ''' <summary>
    ''' Starts the next item playing
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Qae/Go", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Starts the next Log Item playing")>
    Function QaeGo() As Boolean

    ''' <summary>
    ''' Changes the QAE Mode
    ''' </summary>
    ''' <param name="mode">The requested mode</param>
    <OperationContract()>
    <WebGet(UriTemplate:="Qae/ChangeMode?mode={mode}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Changes the QAE Mode")>
    Function QaeChangeMode(mode As DbCoreShared.QaeModeEnum) As Boolean

    ''' <summary>
    ''' Dumps the specified item
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Qae/DumpItem?itemIndex={itemIndex}&dumpType={dumpType}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Dumps the specified QAE Item. Note, itemIndex is zero based. Valid values for dumpType are HardClose|SoftFade")>
    Sub QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum)

    ''' <summary>
    ''' Toggles the QAE Item's chain type
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Qae/ToggleItemChainType?itemIndex={itemIndex}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Toggles the QAE Item's chain type. Note, itemIndex is zero based.")>
    Sub QaeToggleItemChainType(itemIndex As Integer)

    ''' <summary>
    ''' Gets all of the items in QAE
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Qae/GetCurrentItems", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets all items currently in QAE")>
    <FaultContract(GetType(ErrorData))>
    Function QaeGetCurrentItems() As QaeItems

#End Region

#Region " Log "

    ''' <summary>
    ''' Reads the items from the Log
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Log/ReadDisplayItems?start={startSequenceBase}&end={endSequenceBase}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Reads the display items from the log for the specified range of items (using sequence numbers - e.g. 2018013009 for the 9am UTC hour for 30th January 2018")>
    Function LogReadDisplayItems(startSequenceBase As Integer, endSequenceBase As Integer) As LogItems

    ''' <summary>
    ''' Reads the display items from the log
    ''' </summary>
    ''' <param name="populateMissingSequences">If true, will return just the hours requested, otherwise will translate the start/end sequences into day boundaries</param>
    <OperationContract()>
    <WebGet(UriTemplate:="Log/ReadDisplayItemsForHours?start={startSequenceBase}&end={endSequenceBase}&populateMissingSequences={populateMissingSequences}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Reads the display items from the log for the specified hours (using sequence numbers - e.g. 2018013009 for the 9am UTC hour for 30th January 2018")>
    Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As LogItems

    ''' <summary>
    ''' Toggles the specified LogItem's chain type
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="Log/ChangeItemChainType?logReference={logReference}&chainType={chainType}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Sets the Log Item's chain type - chainType=Stop|Auto|Sweep")>
    Function LogSetItemChainType(logReference As Integer, chainType As LogItemChainTypeEnum) As Boolean

#End Region

#Region " OnAirControl "

    ''' <summary>
    ''' Request the On-Air Control
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="OnAirControl/Request", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Requests On-Air Control")>
    Function OnAirControlRequest() As Boolean

    ''' <summary>
    ''' Release the On-Air Control
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="OnAirControl/Release", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Releases On-Air Control")>
    Function OnAirControlRelease() As Boolean
#End Region

#Region " Current User "

    ''' <summary>
    ''' Returns the same MyriadUser type that the callback contract pushes through
    ''' CurrentUserChanged. A change to MyriadUser therefore affects both the polled and the pushed
    ''' form.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="CurrentUser/Get", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Requests information about the currently logged in user")>
    Function CurrentUserGetInfo() As MyriadUser

#End Region

End Interface

End Namespace
