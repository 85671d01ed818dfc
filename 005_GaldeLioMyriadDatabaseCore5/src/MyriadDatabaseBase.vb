Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' What every Myriad database object offers to views, logs and tiles that need only the basics:
''' its name, description and settings, the signed-in user, media id limits, station attributes
''' (cached), station settings and logs. MyriadDatabase is the full implementation.
''' </summary>
Public MustInherit Class MyriadDatabaseBase
    Inherits Databases
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Enums and structures"
    ''' <summary>
    ''' Kinds of artist information kept in ArtistsExternalInfo (one row each in ExternalInfoTypes).
    ''' </summary>
    Public Enum ExternalInfoTypesEnum
        <Description("Wikipedia")>
        Wikipedia = 1
        <Description("Twitter")>
        Twitter = 2
    End Enum

    ''' <summary>
    ''' Against what CheckMediaItemsSyncedAsync checks items.
    ''' </summary>
    Public Enum CheckItemsSyncTypeEnum
        MediaUplinkDownlink = 0
    End Enum

    ''' <summary>
    ''' A media item and which of its parts must be in step with the server.
    ''' </summary>
    Public Structure SyncMediaItemsStruct
        Public Enum SyncTypeEnum
            MediaAudioUAC = 0
        End Enum

        Public MediaItem As MediaItem
        Public SyncType As SyncTypeEnum

        Public Sub New(item As MediaItem, type As SyncTypeEnum)
            MediaItem = item
            SyncType = type
        End Sub
    End Structure
#End Region

#Region "Database"
    Private _DatabaseName As String = ""
    Public Property DatabaseName As String
        Get
            Return _DatabaseName
        End Get
        Set(value As String)
            If _DatabaseName <> value Then
                _DatabaseName = value
                NotifyPropertyChanged("DatabaseName")
            End If
        End Set
    End Property

    Private _DatabaseDescription As DatabaseDescription
    ''' <summary>
    ''' The database's main (SubType 0) description row, read when it is opened.
    ''' </summary>
    Public Property DatabaseDescription As DatabaseDescription
        Get
            Return _DatabaseDescription
        End Get
        Set(value As DatabaseDescription)
            _DatabaseDescription = value
            NotifyPropertyChanged("DatabaseDescription")
        End Set
    End Property

    Private _DatabaseSettings As DatabaseSettings
    Public Property DatabaseSettings As DatabaseSettings
        Get
            Return _DatabaseSettings
        End Get
        Set(value As DatabaseSettings)
            _DatabaseSettings = value
            NotifyPropertyChanged("DatabaseSettings")
        End Set
    End Property

    Private _CurrentUser As MyriadUser
    ''' <summary>
    ''' The user the program signed in; permission checks read it.
    ''' </summary>
    Public Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            _CurrentUser = value
            NotifyPropertyChanged("CurrentUser")
        End Set
    End Property

    ''' <summary>
    ''' True when SQL Server may send this program change notifications (SqlDependency).
    ''' </summary>
    Protected Function CanRequestNotifications() As Boolean
        Try
            Dim permission As New SqlClientPermission(PermissionState.Unrestricted)
            permission.Demand()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Media ids"
    ''' <summary>
    ''' The highest media id the database uses (its media settings), or the largest possible when
    ''' the settings are not read yet.
    ''' </summary>
    Public ReadOnly Property MaxMediaId As Integer
        Get
            If DatabaseSettings Is Nothing Then Return DatabaseSettings.MaximumPossibleMediaId
            Return DatabaseSettings.Media.MaxMediaId
        End Get
    End Property

    Public Function IsMediaIdValid(mediaId As Integer) As Boolean
        Return mediaId >= 1 AndAlso mediaId <= MaxMediaId
    End Function

    Public MustOverride ReadOnly Property MediaBasic As IMedia
    Public MustOverride Function CheckMediaItemsSyncedAsync(items As List(Of SyncMediaItemsStruct), checkType As CheckItemsSyncTypeEnum) As Task(Of Boolean)
    Public MustOverride Function CheckMediaItemFileLastModifiedDateAsync(mediaId As Integer) As Task
#End Region

#Region "Stations"
    Public MustOverride Function ReadStationInfos(stationType As StationInfo.StationTypeEnum?, isEnabledState As Boolean?, silentMode As Boolean) As List(Of StationInfo)
    Public MustOverride Function ReadStationInfosAsync(stationType As StationInfo.StationTypeEnum?, isEnabledState As Boolean?, silentMode As Boolean) As Task(Of List(Of StationInfo))
    Public MustOverride Function GetStationSettings(stationId As Integer, silentMode As Boolean) As StationSettings
    Public MustOverride Function GetSharedPlayoutLog(stationId As Integer, silentMode As Boolean) As ILog
    Public MustOverride Function GetStationLogoFilename(stationId As Integer) As String
    Public MustOverride Function ReadLiveReadScripts() As List(Of Live.LiveReadScriptInfo)
    Public MustOverride Function ReadLiveReadScript(reference As String) As String
#End Region

#Region "Attributes"
    Public MustOverride Function ReadAttributeTypes() As List(Of AttributeTypeInfo)
    Public MustOverride Function ReadAttributeTypesAsync() As Task(Of List(Of AttributeTypeInfo))
    ''' <summary>
    ''' The station whose attribute set a station uses (negative when there is none).
    ''' </summary>
    Public MustOverride Function GetStationAttributesId(actualStationId As Integer) As Integer
    Public MustOverride Function ReadStationAttributes(Optional stationId As Integer = -1, Optional itemType As MediaItemTypes = CType(-1, MediaItemTypes), Optional attributeType As AttributeTypeInfo.AttributesTypeEnum = CType(-1, AttributeTypeInfo.AttributesTypeEnum), Optional silentMode As Boolean = False) As List(Of StationAttribute)
    Public MustOverride Function ReadStationAttributesAsync(Optional stationId As Integer = -1, Optional itemType As MediaItemTypes = CType(-1, MediaItemTypes), Optional attributeType As AttributeTypeInfo.AttributesTypeEnum = CType(-1, AttributeTypeInfo.AttributesTypeEnum), Optional silentMode As Boolean = False) As Task(Of List(Of StationAttribute))
    Public MustOverride Function ReadActiveStationAttributesAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of AttributeType))
    Public MustOverride Function ReadActiveChildAttributesForParentAttributeAsync(stationId As Integer, itemType As MediaItemTypes, parentAttributeType As AttributeTypeInfo.AttributesTypeEnum, parentAttributeNumber As Integer, childAttributeType As AttributeTypeInfo.AttributesTypeEnum, silentMode As Boolean) As Task(Of List(Of Integer))

    Private _StationsAttributes As New Dictionary(Of Integer, List(Of StationAttribute))
    ''' <summary>
    ''' Every station attribute, by the id of the station (attribute set) it belongs to, as
    ''' CacheAllStationAttributesAsync last read them.
    ''' </summary>
    Protected ReadOnly Property StationsAttributes As Dictionary(Of Integer, List(Of StationAttribute))
        Get
            Return _StationsAttributes
        End Get
    End Property

    ''' <summary>
    ''' Reads all station attributes into the cache that GetStationAttribute(s) use. A failed read
    ''' keeps the previous cache.
    ''' </summary>
    Public Async Function CacheAllStationAttributesAsync() As Task
        Dim all = Await ReadStationAttributesAsync(silentMode:=True)
        If all Is Nothing Then Return
        _StationsAttributes = all.GroupBy(Function(a) a.StationId).ToDictionary(Function(g) g.Key, Function(g) g.ToList)
    End Function

    ''' <summary>
    ''' The cached attributes of the station's attribute set, item type and attribute type.
    ''' </summary>
    Public Function GetStationAttributes(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum) As List(Of StationAttribute)
        Dim attributesId = If(stationId > 0, GetStationAttributesId(stationId), stationId)
        Dim stationAttributes As List(Of StationAttribute) = Nothing
        If Not _StationsAttributes.TryGetValue(attributesId, stationAttributes) Then Return New List(Of StationAttribute)
        Return stationAttributes.Where(Function(a) a.ItemType = itemType AndAlso a.AttributeType = attributeType).ToList
    End Function

    ''' <summary>
    ''' The cached attribute with that number, or Nothing.
    ''' </summary>
    Public Function GetStationAttribute(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As StationAttribute
        Return GetStationAttributes(stationId, itemType, attributeType).FirstOrDefault(Function(a) a.AttributeNumber = attributeNumber)
    End Function

    ''' <summary>
    ''' The cached attribute whose description (or one of its aliases) is the text given; an item
    ''' type of -1 matches every item type.
    ''' </summary>
    Public Function FindAttributeByDescription(description As String, stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, ignoreCase As Boolean) As StationAttribute
        If String.IsNullOrWhiteSpace(description) Then Return Nothing
        Dim comparison = If(ignoreCase, StringComparison.CurrentCultureIgnoreCase, StringComparison.CurrentCulture)
        Dim attributesId = If(stationId > 0, GetStationAttributesId(stationId), stationId)
        Dim stationAttributes As List(Of StationAttribute) = Nothing
        If Not _StationsAttributes.TryGetValue(attributesId, stationAttributes) Then Return Nothing
        Return stationAttributes.FirstOrDefault(Function(a) (CInt(itemType) = -1 OrElse a.ItemType = itemType) AndAlso a.AttributeType = attributeType AndAlso
                                                    (String.Equals(a.Description, description.Trim, comparison) OrElse
                                                     (a.Aliases IsNot Nothing AndAlso a.Aliases.Any(Function(al) String.Equals(al, description.Trim, comparison)))))
    End Function
#End Region

End Class
